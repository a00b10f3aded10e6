/*
 * Base record for files and folders holding the fields they share. It is built either from a typed
 * data interface or from a raw JObject. Permissions and vetoes live in private lists that are
 * exposed only as read-only views and refilled through setters. Because the data contract
 * serializer skips constructors, OnDeserializing recreates those lists before the serializer calls
 * the setters.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.Serialization;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    public abstract class WildcatRecord
    {
        #region Private fields

        /// <summary>
        /// Backing lists for Permissions and Veto; the setters refill these instances and never
        /// replace them.
        /// </summary>
        private List<string> _permissions = new List<string>();
        private List<string> _veto = new List<string>(); 

        #endregion

        #region Public properties

        [DataMember]
        public string Id { get; set; }

        [DataMember]
        public string ParentId { get; set; }

        [DataMember]
        public string AccountRefId { get; set; }

        [DataMember]
        public string Path { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string CreatedBy { get; set; }

        [DataMember]
        public string ModifiedBy { get; set; }

        [DataMember]
        public DateTime CreatedDate { get; set; }

        [DataMember]
        public DateTime ModifiedDate { get; set; }

        [DataMember]
        public bool SoftDeleted { get; set; }

        /// <summary>
        /// The getter wraps the live list. The setter copies the items, so it never keeps the
        /// caller's list, and the value must not be null.
        /// </summary>
        [DataMember]
        public ReadOnlyCollection<string> Permissions
        {
            get
            {
                return _permissions.AsReadOnly();
            }

            set
            {
                _permissions.Clear();

                foreach (var permission in value)
                {
                    _permissions.Add(permission);
                }
            }
        }
        
        [DataMember]
        public ReadOnlyCollection<string> Veto
        {
            get
            {
                return _veto.AsReadOnly();
            }

            set
            {
                _veto.Clear();

                foreach (var vetoItem in value)
                {
                    _veto.Add(vetoItem);
                }
            }
        } 

        #endregion
        
        #region Constructors

        protected WildcatRecord()
        { }

        /// <summary>
        /// The source's Permissions and Veto lists must not be null, since AsReadOnly is called on
        /// each.
        /// </summary>
        internal WildcatRecord(IWildcatRecord jsonData)
        {
            Id = jsonData.Id;
            ParentId = jsonData.ParentId;
            AccountRefId = jsonData.AccountRefId;
            Path = jsonData.Path;
            Name = jsonData.Name;
            CreatedBy = jsonData.CreatedBy;
            ModifiedBy = jsonData.ModifiedBy;
            CreatedDate = jsonData.CreatedDate;
            ModifiedDate = jsonData.ModifiedDate;
            // The items are copied into this record's own lists, so later changes to the source
            // lists do not reach it.
            Permissions = jsonData.Permissions.AsReadOnly();
            Veto = jsonData.Veto.AsReadOnly();
            SoftDeleted = jsonData.SoftDeleted;
        }

        /// <summary>
        /// Builds the record from a JSON item of the service; the dates are epoch milliseconds and
        /// must be present.
        /// </summary>
        internal WildcatRecord(JObject jObject)
        {
            Id = (string)jObject["id"];
            ParentId = (string)jObject["parentId"];
            AccountRefId = (string)jObject["accountRefId"];
            // Path is read from the parentPath key.
            Path = (string)jObject["parentPath"];
            Name = (string)jObject["name"];
            CreatedBy = (string)jObject["createdBy"];
            ModifiedBy = (string)jObject["modifiedBy"];
            CreatedDate = jObject["createdDate"].ToDateTime();
            ModifiedDate = jObject["modifiedDate"].ToDateTime();
            // Reads the string arrays under these keys through the JTokensToList extension.
            Permissions = jObject.JTokensToList<string>("permissions").AsReadOnly();
            Veto = jObject.JTokensToList<string>("veto").AsReadOnly();
            // A missing or null softDeleted value becomes false.
            SoftDeleted = (bool?)jObject["softDeleted"] ?? false;
        }
        #endregion

        /// <summary>
        /// The serializer then sets Permissions and Veto through their setters, which Clear and Add
        /// into the lists recreated here.
        /// </summary>
        [OnDeserializing]
        private void OnDeserializing(StreamingContext context)
        {
            // lists need to be reinstantiated since this will not run setters or constructor
            _permissions = new List<string>();
            _veto = new List<string>();
        }
    }
}
