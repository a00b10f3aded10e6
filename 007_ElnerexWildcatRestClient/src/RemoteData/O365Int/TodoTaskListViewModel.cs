/*
 * Adds a grouping label that separates dynamic lists from regular lists in the view. The label is
 * kept out of serialization and re-notified whenever IsDynamic changes.
 */
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class TodoTaskListViewModel : TodoTaskList
    {
        [IgnoreDataMember]
        public string ViewGroupName => IsDynamic ? Properties.Resources.DynamicListsCategoryLabel: Properties.Resources.ListsCategoryLabel;

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            if (propertyName == nameof(IsDynamic))
            {
                NotifyPropertyChanged(nameof(ViewGroupName));
            }
        }
    }
}
