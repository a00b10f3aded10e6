/*
 * Empty subclass that fixes the keeper's view model type to JiraImportViewModel.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraImportViewModelKeeper : Elnerex.UI.WPF.ViewModels.ObservableViewModelKeeper<JiraImportViewModel>
    {
    }
}
