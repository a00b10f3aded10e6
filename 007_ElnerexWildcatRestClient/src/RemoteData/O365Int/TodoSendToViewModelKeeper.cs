using System.Windows.Markup;

using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Exposes the send-to view model as a XAML resource for bindings outside the DataContext.
    /// </summary>
    public class TodoSendToViewModelKeeper : ObservableViewModelKeeper<TodoSendToViewModel>
    {
    }
}
