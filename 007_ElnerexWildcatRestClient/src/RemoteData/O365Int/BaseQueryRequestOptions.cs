/*
 * Extends the base request options with a serializable collection of preview items of a
 * caller-chosen item type, also exposed through the interface in non-generic form.
 */
using System.Runtime.Serialization;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
  [DataContract]
  public class BaseQueryRequestOptions <TPreviewItem> : BaseRequestOptions, IBaseQueryRequestOptions where TPreviewItem : BaseItem
  {
    public BaseQueryRequestOptions()
    {
    }

    [DataMember(Name = "previewItems")]
    public ObservableCollectionImpl<TPreviewItem> PreviewItems
    {
      get { return m_previewItems; }
      // Only derived classes in the same assembly can replace the collection, and a notification
      // is raised only when Equals reports it as different.
      private protected set
      {
        if (!m_previewItems.Equals(value))
        {
          m_previewItems = value;
          NotifyPropertyChanged(nameof (PreviewItems));
        }
      }
    }

    [IgnoreDataMember]
    IObservableCollectionBase IBaseQueryRequestOptions.PreviewItems
    {
      get { return PreviewItems; }
    }

    #region PRIVATE MEMBERS
    private ObservableCollectionImpl<TPreviewItem> m_previewItems = new ObservableCollectionImpl<TPreviewItem>();
    #endregion
  }
}
