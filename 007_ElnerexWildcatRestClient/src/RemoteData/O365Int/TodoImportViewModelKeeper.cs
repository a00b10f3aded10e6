using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int;

/// <summary>
/// ViewModel stub with <see cref="TodoImportViewModel"/> type parameter.
/// Provides the top level ViewModel for Import Wizard UI.
/// </summary>
public class TodoImportViewModelKeeper : ObservableViewModelKeeper<TodoImportViewModel>
{
}
