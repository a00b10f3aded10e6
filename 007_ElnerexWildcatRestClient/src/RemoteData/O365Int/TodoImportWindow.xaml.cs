using Elnerex.IO.Utilities;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Wpf.Ui.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int;

/// <summary>
/// Interaction logic for TodoImportWindow.xaml
/// </summary>
public partial class TodoImportWindow : BaseWindow, IBaseImportDialogService<TodoQuery>
{
    public TodoImportWindow(ITodoDataClient client)
        : base(client.Host.HostHWND)
    {
        var viewModel = new TodoImportViewModel();
        viewModel.Initialize(client, this);
        Init(viewModel);
    }

    public TodoImportWindow(ITodoDataClient client, TodoQuery query)
        : base(client.Host.HostHWND)
    {
        var viewModel = new TodoImportViewModel();
        viewModel.Initialize(client, query, this);
        Init(viewModel);
    }

    public TodoImportViewModel ViewModel { get; private set; }

    public void ShowErrorMessage(string message, Exception e = null)
    {
        // The error details carry the exception's message when one is supplied, and stay null when
        // it is not.
        TodoConfirmationWindow window = new()
        {
            Owner = this,
            Title = Properties.Resources.TodoImportTitle,
            Message = message,
            Details = e?.Message,
            CancelText = null,
            ConfirmText = Properties.Resources.OkCommand,
            ConfirmAppearence = ControlAppearance.Caution,
        };
        window.ShowDialog();
    }

    public TodoQuery CreateNewQuery()
    {
        // The names of all queries in the view model are passed in, so the new default name can be
        // checked against every existing query.
        string name = StringUtilities.BuildUniqueName(
            Properties.Resources.QueryNameFormat,
            ViewModel.Queries.Select(q => q.Model.Name),
            1);
        return new TodoQuery { Name = name };
    }

    public bool RenameQuery(TodoQuery query)
    {
        var icon = (System.Windows.Media.ImageSource)Resources["ToDoDrawingImage"];
        var queries = ViewModel.Queries.Select(q => q.Model).ToList();
        var window = new BaseRenameQueryWindow(
            query,
            queries,
            icon,
            Properties.Resources.TodoImportTitle)
        { Owner = this };
        // ShowDialog returns a nullable bool, so a window closed without a result counts as false,
        // meaning not renamed.
        return window.ShowDialog().GetValueOrDefault();
    }

    public bool RenameConnection()
    {
        var icon = (System.Windows.Media.ImageSource)Resources["ToDoDrawingImage"];
        var window = new BaseRenameConnectionWindow(ViewModel.Client, icon)
        { Owner = this };
        return window.ShowDialog().GetValueOrDefault();
    }

    public bool ConfirmationQueryDelete(TodoQuery query)
    {
        TodoConfirmationWindow window = new()
        {
            Owner = this,
            Title = Properties.Resources.TodoImportTitle,
            Message = Properties.Resources.DeleteQueryMessage,
            Details = string.Format(Properties.Resources.DeleteQueryDetailsFormat, query.Name),
            ConfirmText = Properties.Resources.DeleteCommand,
            ConfirmAppearence = ControlAppearance.Danger,
            CancelText = Properties.Resources.CancelCommand
        };
        return window.ShowDialog().GetValueOrDefault();
    }

    public bool ConfirmationSaveQueryChanges(TodoQuery query)
    {
        TodoConfirmationWindow window = new()
        {
            Owner = this,
            Title = Properties.Resources.TodoImportTitle,
            Message = Properties.Resources.SaveModifiedQuery,
            Details = string.Format(Properties.Resources.SaveModifiedQueryDetailsFormat, query.Name),
            ConfirmText = Properties.Resources.SaveCommand,
            CancelText = Properties.Resources.CancelCommand
        };
        return window.ShowDialog().GetValueOrDefault();
    }

    public bool ConfirmationConnectionDelete()
    {
        TodoConfirmationWindow window = new()
        {
            Owner = this,
            Title = Properties.Resources.TodoImportTitle,
            Message = Properties.Resources.DeleteConnectionMessage,
            Details = string.Format(
                Properties.Resources.DeleteConnectionDetailsFormat,
                ViewModel.ConnectionName,
                ViewModel.Queries.Count),
            ConfirmText = Properties.Resources.DeleteCommand,
            ConfirmAppearence = ControlAppearance.Danger,
            CancelText = Properties.Resources.CancelCommand
        };
        return window.ShowDialog().GetValueOrDefault();
    }

    private void OnRequestCloseWindow(
    object sender,
    RequestCloseDialogEventArgs e)
    {
        // Setting DialogResult on a window opened with ShowDialog closes it, and OnClosing then
        // lets the close go ahead because the result is no longer null.
        DialogResult = e.DialogResult;
    }

    private void OnClosing(object sender, CancelEventArgs e)
    {
        // A null result means the close did not come from the view model, for example from the
        // title bar button. It then runs the cancel command, or blocks the close when that command
        // cannot run.
        if (DialogResult == null)
        {
            if (ViewModel.CancelCommand.CanExecute(sender))
            {
                ViewModel.CancelCommand.Execute(sender);
            }
            else
            {
                e.Cancel = true;
            }
        }
    }

    private void OnMaxItemCountFocusLost(object sender, RoutedEventArgs e)
    {
        // An emptied box is refilled with the current query's stored MaxItemCount. The ?? fallback
        // leaves it empty when the box has no number formatter.
        if (sender is NumberBox nb && string.IsNullOrEmpty(nb.Text))
        {
            int? modelValue = ViewModel.CurrentQuery?.Model?.Options.MaxItemCount;
            nb.Text = nb.NumberFormatter?.FormatInt(modelValue) ?? string.Empty;
        }
    }

    private void Init(TodoImportViewModel viewModel)
    {
        // ViewModel has to be set before InitializeComponent, because the XAML bindings and
        // CreateNewQuery read it.
        ViewModel = viewModel;
        ViewModel.RequestCloseDialog += OnRequestCloseWindow;
        InitializeComponent();
        ((TodoImportViewModelKeeper)Resources["ModelKeeper"]).Model = ViewModel;
        // The ModelKeeper resource only exists after InitializeComponent has loaded the XAML, so
        // it must be fed the view model after that call.
        DataContext = ViewModel;
    }
}
