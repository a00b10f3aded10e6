/*
 * Empty base; subclasses such as the sign-in keeper inherit NotifyPropertyChanged from
 * ObservableModel.
 */
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	public class JiraObservableModel : ObservableModel
	{
	}
}
