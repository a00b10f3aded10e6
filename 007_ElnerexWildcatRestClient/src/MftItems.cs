/*
 * Wrapper objects for gallery items, built by copying values out of IMft data interfaces into
 * properties with internal setters. MftItem copies the reference, name and type that maps and
 * categories share, and each derived class copies its own fields after the base constructor runs.
 * Each derived class also chooses which of its URLs serves as IconUrl, so callers can show an icon
 * for either kind through the base type.
 */
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class MftItem : IMftData
    {
        public string ItemRef { get; internal set; }
        public string Name { get; internal set; }
        public string ItemType { get; internal set; }
        public abstract string IconUrl { get; }

        /// <summary>
        /// Runs before the derived constructor, so the common fields are already set when MftMap or
        /// MftCategory copies the rest.
        /// </summary>
        protected MftItem(IMftData item)
        {
            ItemRef = item.ItemRef;
            Name = item.Name;
            ItemType = item.ItemType;
        }
    }

    public class MftMap : MftItem, IMftMapData
    {
        public List<string> Categories { get; internal set; }
        public string Description { get; internal set; }
        public string MMapUrl { get; internal set; }
        public string PreviewImageUrl { get; internal set; }
        public string ThumbnailImageUrl { get; internal set; }
        public string Language { get; internal set; }
        public string Rating { get; internal set; }
        public string CreatedBy { get; internal set; }
        public DateTime CreatedDate { get; internal set; }
        public DateTime LastUpdatedDate { get; internal set; }
        /// <summary>
        /// For maps the icon is the thumbnail image, so a null ThumbnailImageUrl gives a null icon.
        /// </summary>
        public override string IconUrl { get { return ThumbnailImageUrl; } }

        public MftMap(IMftMapData item) : base(item)
        {
            Description = item.Description;
            MMapUrl = item.MMapUrl;
            PreviewImageUrl = item.PreviewImageUrl;
            ThumbnailImageUrl = item.ThumbnailImageUrl;
            Language = item.Language;
            CreatedBy = item.CreatedBy;
            CreatedDate = item.CreatedDate;
            LastUpdatedDate = item.LastUpdatedDate;
            // Categories is a List, so this stores the same list instance as the source; changes
            // made through either object show in both.
            Categories = item.Categories;
            Rating = item.Rating;
        }
    }

    public class MftCategory : MftItem, IMftCategoryData
    {
        public string ParentCategoryItemRef { get; internal set; }
        public string CategoryIconUrl { get; internal set; }
        /// <summary>
        /// For categories the icon is the category's own icon URL.
        /// </summary>
        public override string IconUrl { get { return CategoryIconUrl; } }

        public MftCategory(IMftCategoryData item) : base(item)
        {
            ParentCategoryItemRef = item.ParentCategoryItemRef;
            CategoryIconUrl = item.CategoryIconUrl;
        }
    }
}
