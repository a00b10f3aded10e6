/*
 * Empty base view model; subclasses inherit NotifyPropertyChanged from ObservableViewModel.
 */
using Elnerex.UI.WPF.View_Models;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	public class JiraBaseViewModel : ObservableViewModel
	{
	}
}
