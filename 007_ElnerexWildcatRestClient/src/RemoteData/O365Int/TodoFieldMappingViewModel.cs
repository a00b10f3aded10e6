using Elnerex.Wildcat.RestClient.Properties;
using System.Windows;
using System.Windows.Controls;
using Grid = Wpf.Ui.Controls.Grid;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int;

/// <summary>
/// Encapsulates the behaviour of the field mapping subviews
/// </summary>
public class TodoFieldMappingViewModel : BaseFieldMappingViewModel<ITodoDataClient, TodoQuery>
{
    /// <summary>
    /// Adds nothing to the base class; it fixes the To-Do client and query types so the field
    /// mapping subviews can create it without arguments.
    /// </summary>
    public TodoFieldMappingViewModel() : base()
    {
    }
}
