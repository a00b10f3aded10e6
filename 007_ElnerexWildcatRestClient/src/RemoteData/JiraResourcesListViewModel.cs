/*
 * Keeps view-model wrappers for a list of resources plus the selected resource id, and Initialize
 * rebuilds them together.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	public class JiraResourcesListViewModel : JiraBaseViewModel
	{
		public ObservableCollection<JiraResourceViewModel> Resources { get; set; } = new ObservableCollection<JiraResourceViewModel>();

		public string SelectedResourceId { get; set; } = string.Empty;

		public void Initialize(IEnumerable<JiraResource> resources)
		{
			// Replaces the collection rather than clearing it, sorts it by Name and resets the
			// selection, then announces both properties in one call; a null argument throws from
			// the query.
			Resources = new ObservableCollection<JiraResourceViewModel>(
				from r in resources orderby r.Name select new JiraResourceViewModel(r));

			SelectedResourceId = string.Empty;

			NotifyPropertyChanged(
				new string[]{
					nameof(Resources),
					nameof(SelectedResourceId)
				}
			);
		}
	}
}
