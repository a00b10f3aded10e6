/*
 * Host that exposes a mutable collection of preview items of the given item type.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBasePrieviewItemViewModelHost<TPreviewItem> where TPreviewItem : BaseItem
    {
        ICollection<TPreviewItem> PreviewItems { get; }
    }
}
