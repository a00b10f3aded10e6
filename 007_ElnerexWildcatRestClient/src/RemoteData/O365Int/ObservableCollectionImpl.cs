using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace Elnerex
{
    /// <summary>
    /// A collection that reports its changes, seen without its item type.
    /// </summary>
    public interface IObservableCollectionBase : INotifyCollectionChanged
    {
    }

    public interface IObservableCollection<T> : IObservableCollectionBase, IList<T>
    {
    }
}

namespace Elnerex.UI.WPF.ViewModels
{
    /// <summary>
    /// The observable collection that the query models keep their mappings and preview items in.
    /// </summary>
    public class ObservableCollectionImpl<T> : ObservableCollection<T>, IObservableCollection<T>
    {
        public ObservableCollectionImpl()
        {
        }

        public ObservableCollectionImpl(IEnumerable<T> collection)
            : base(collection)
        {
        }
    }
}
