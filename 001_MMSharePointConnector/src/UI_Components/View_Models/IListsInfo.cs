/*
 * Exposes the mapped lists and their merged column schema to bindings, with change notification.
 */
using O365Comm.Columns;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace MMSharePointConnector.UI_Components.View_Models
{
    public interface IListsInfo : INotifyPropertyChanged
    {
        IEnumerable<ListMappingViewModel> MappedLists { get; }

        ObservableCollection<BaseColumn> MergedSchema { get; }
    }
}
