/*
 * Describes read-only MFT items: a base with reference, name and item type, extended by map fields
 * (categories, URLs, language, rating, author, dates) and category fields (parent reference,
 * icon). JsonMftData implements both extensions on one class.
 */
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    public interface IMftData
    {
        string ItemRef { get; }
        string Name { get; }
        string ItemType { get; }
    }

    public interface IMftMapData : IMftData
    {
        List<string> Categories { get; }
        string Description { get; }
        string MMapUrl { get; }
        string PreviewImageUrl { get; }
        string ThumbnailImageUrl { get; }
        string Language { get; }
        string Rating { get; }
        string CreatedBy { get; }
        DateTime CreatedDate { get; }
        DateTime LastUpdatedDate { get; }
    }

    public interface IMftCategoryData : IMftData
    {
        string ParentCategoryItemRef { get; }
        string CategoryIconUrl { get; }
    }
}
