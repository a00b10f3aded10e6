/*
 * Data contracts for replies that describe one stored item after download, upload or duplication,
 * giving its id from uuid, its service URL, name, path and timestamps. Upload and duplicate
 * replies reuse the same fields through empty subclasses, so each can be read as its own type
 * while sharing one shape.
 */
using System;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    // {
    //   "uuid": "05d983a6-ec09-11ea-dd97-b0e9f72ade08",
    //   "url": "https://localhost:0/05d983a6-ec09-11ea-dd97-b0e9f72ade08",
    //   "name": "1.MMD",
    //   "path": "/folder/",
    //   "createdAt": "2020-08-27T07:54:25.427Z",
    //   "updatedAt": "2020-08-27T07:54:25.427Z"
    // }

    [DataContract]
    public class CloudItemDownload
    {
        /// <summary>
        /// Used to build the item address; ToRemoteBriefItem does not use the Url field.
        /// </summary>
        [DataMember(Name = CloudApi.Uuid)]
        public string Id { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Url)]
        public string Url { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Name)]
        public string Name { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Path)]
        public string Path { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.CreatedAt)]
        public DateTime? CreatedAt { get; set; }

        [DataMember(Name = CloudApi.UpdatedAt)]
        public DateTime? UpdatedAt { get; set; }
    }

    [DataContract]
    public class CloudItemUpload : CloudItemDownload
    {
    }

    [DataContract]
    public class CloudItemDuplicate : CloudItemDownload
    {
    }
}
