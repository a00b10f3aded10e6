/*
 * Treats an item as selected when the host's PreviewItems holds an entry with the same Id; no flag
 * is stored locally. Setting IsSelected adds a new TPreviewItem carrying the item's Id or removes
 * the matching entry, and does nothing when the list already agrees.
 */
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class BasePrieviewItemSelectionViewModel<TItem, TPreviewItem> :
        Elnerex.UI.WPF.ViewModels.ObservableModel
        where TItem : BaseItem
        where TPreviewItem : BaseItem, new()
    {
        private IBasePrieviewItemViewModelHost<TPreviewItem> m_host;
        private TItem m_item;

        internal virtual void Initialize(
            IBasePrieviewItemViewModelHost<TPreviewItem> host,
            TItem item)
        {
            Host = host;
            Model = item;
        }

        public bool IsSelected
        {
            get => GetSelected();
            set
            {
                if (SetSelected(value))
                {
                    NotifyPropertyChanged();
                }
            }
        }

        public TItem Model
        {
            get => m_item;
            private protected set
            {
                if (m_item != value)
                {
                    m_item = value;
                    NotifyPropertyChanged();
                }
            }
        }

        internal IBasePrieviewItemViewModelHost<TPreviewItem> Host
        {
            get => m_host;
            private set
            {
                if (m_host != value)
                {
                    m_host = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Only the Id is taken from Model; no other value of the item is copied into the preview
        /// entry.
        /// </summary>
        private protected virtual TPreviewItem BuildPreviewItem()
        {
            return new TPreviewItem { Id = Model.Id };
        }

        /// <summary>
        /// Null without a host. Otherwise it returns the first preview entry whose Id equals
        /// Model's, which requires Model to be set.
        /// </summary>
        private protected virtual TPreviewItem GetItemSelection()
        {
            var host = Host;
            if (null == host)
            {
                return null;
            }

            return
                host.PreviewItems.
                FirstOrDefault(fv => fv.Id == this.Model.Id);
        }

        private protected virtual bool GetSelected()
        {
            return null != GetItemSelection();
        }

        /// <summary>
        /// For example, selecting an item absent from PreviewItems adds one entry and returns true.
        /// Selecting it again finds that entry and returns false without adding a duplicate.
        /// Deselecting removes the instance that was found.
        /// </summary>
        private protected virtual bool SetSelected(bool selected)
        {
            var selectedItem = GetItemSelection();
            var result = (selected != (null != selectedItem));

            if (result)
            {
                if (selected)
                {
                    var selectedItemToAdd = BuildPreviewItem();
                    Host.PreviewItems.Add(selectedItemToAdd);
                }
                else
                {
                    Host.PreviewItems.Remove(selectedItem);
                }
            }

            return result;
        }
    }
}
