/*
 * Data contract for one file or folder entry as the service lists it; extension methods turn it
 * into the program's file or folder model. Its type text decides which model is built, and the two
 * helper properties are kept out of serialization.
 */
using System;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Elnerex.IO.Utilities;
using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudItem
    {
        /// <summary>
        /// The id comes from the uuid field, not from id.
        /// </summary>
        [DataMember(Name = CloudApi.Uuid)]
        public string Id { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Name)]
        public string Name { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Path)]
        public string Path { get; set; } = string.Empty;

        /// <summary>
        /// Compared case-sensitively with "file" and "folder" by IsFile and IsFolder; any other
        /// value makes both false.
        /// </summary>
        [DataMember(Name = CloudApi.Type)]
        public string Type { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Size)]
        public ulong Size { get; set; }

        [DataMember(Name = CloudApi.Hash)]
        public string Hash { get; set; } = string.Empty;

        /// <summary>
        /// Nullable, so a missing timestamp stays null and the converted model gets no date.
        /// </summary>
        [DataMember(Name = CloudApi.CreatedAt)]
        public DateTime? CreatedAt { get; set; }

        [DataMember(Name = CloudApi.UpdatedAt)]
        public DateTime? UpdatedAt { get; set; }

        [DataMember(Name = CloudApi.SharedByEmail)]
        public bool SharedByEmail { get ; set;  }

        [DataMember(Name = CloudApi.SharedByLink)]
        public bool SharedByLink { get; set;  }

        /// <summary>
        /// Null when the reply has no owner; the converted item then carries no owner.
        /// </summary>
        [DataMember(Name = CloudApi.Owner)]
        public CloudUser? Owner { get; set; }

        [IgnoreDataMember]
        public bool IsFile => Type.Equals(CloudApi.TypeFile);

        [IgnoreDataMember]
        public bool IsFolder => Type.Equals(CloudApi.TypeFolder);
    }
}
