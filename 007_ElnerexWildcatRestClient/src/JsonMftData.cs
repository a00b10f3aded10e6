/*
 * Holds one MFT item read from JSON by a DataContract serializer, with every field private and
 * exposed through read-only properties. One class serves both the category and map views:
 * MftCategoryData and MftMapData return this same object only when itemType is "CATEGORY" or
 * "MAP", and null otherwise. Dates arrive as long numbers and are turned into DateTime by
 * JsonUtilities.ConvertTimeDate each time they are read.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// DataMember on private fields with no Name set means the serializer matches JSON members by
    /// field name, so renaming a field changes the JSON key it expects.
    /// </summary>
    [DataContract]
    internal class JsonMftData : IMftCategoryData, IMftMapData
    {
        [DataMember]
        private string itemRef;
        [DataMember]
        private string parentCategoryItemRef;
        [DataMember]
        private string name;
        [DataMember]
        private string itemType;
        [DataMember]
        private string categoryIconUrl;
        [DataMember]
        private List<string> categories;
        [DataMember]
        private string description;
        [DataMember]
        private string mMapUrl;
        [DataMember]
        private string rating;
        [DataMember]
        private string previewImageUrl;
        [DataMember]
        private string thumbnailImageUrl;
        [DataMember]
        private string language;
        [DataMember]
        private string createdBy;
        /// <summary>
        /// Kept as the raw number from the JSON; it is converted only when CreatedDate or
        /// LastUpdatedDate is read.
        /// </summary>
        [DataMember]
        private long createdDate;
        [DataMember]
        private long lastUpdatedDate;

        #region IMftCategoryData
        /// <summary>
        /// The == comparison is ordinal and case-sensitive, so "category", "MAP" or a null type all
        /// yield null here.
        /// </summary>
        public IMftCategoryData MftCategoryData { get { return this.itemType == "CATEGORY" ? this : null; } }
        #endregion

        #region IMftMapData
        public IMftMapData MftMapData { get { return this.itemType == "MAP" ? this : null; } }
        #endregion

        #region IMftData

        public string ItemRef
        {
            get { return this.itemRef; }
        }

        public string ParentCategoryItemRef
        {
            get { return this.parentCategoryItemRef; }
        }

        public string Name
        {
            get { return this.name; }
        }

        public string ItemType
        {
            get { return this.itemType; }
        }

        public string CategoryIconUrl
        {
            get { return this.categoryIconUrl; }
        }

        public List<string> Categories
        {
            get { return this.categories; }
        }

        public string Description
        {
            get { return this.description; }
        }

        public string MMapUrl
        {
            get {  return this.mMapUrl; }
        }

        public string PreviewImageUrl
        {
            get { return this.previewImageUrl; }
        }

        public string Rating
        {
            get { return this.rating; }
        }

        public string ThumbnailImageUrl
        {
            get { return this.thumbnailImageUrl; }
        }

        public string Language
        {
            get { return this.language; }
        }

        public string CreatedBy
        {
            get { return this.createdBy; }
        }

        /// <summary>
        /// Conversion runs on every access; a date absent from the JSON keeps its default of 0, and
        /// that 0 is what ConvertTimeDate receives.
        /// </summary>
        public DateTime CreatedDate { get { return JsonUtilities.ConvertTimeDate(this.createdDate); } }

        public DateTime LastUpdatedDate { get { return JsonUtilities.ConvertTimeDate(this.lastUpdatedDate); } }

        #endregion
    }
}
