namespace Elnerex.UI.WPF.View_Models
{
	/// <summary>
	/// The view model base under the namespace that older dialogs use.
	/// </summary>
	public class ObservableViewModel : ViewModels.ObservableModel
	{
	}
}
