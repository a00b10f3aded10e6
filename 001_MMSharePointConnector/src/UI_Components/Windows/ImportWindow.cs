using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Elnerex.UI.WPF.Controls;
using Elnerex.UI.WPF.ViewModels;
using MMSharePointConnector.Data;
using MMSharePointConnector.UI_Components.View_Models;

namespace MMSharePointConnector.UI_Components.Windows
{
    /// <summary>
    /// The query window of a map part: the query's name and lists, with OK and Cancel. A new query
    /// is made for the filter type; an existing definition is edited in place.
    /// </summary>
    public class ImportWindow : BaseWindow
    {
        public ImportWindow(QueryFilterType filterType, IntPtr parentHwnd)
            : this(new ImportViewModel(filterType), parentHwnd)
        {
        }

        public ImportWindow(SyncDefinition syncDefinition, IntPtr parentHwnd)
            : this(new ImportViewModel(syncDefinition), parentHwnd)
        {
        }

        private ImportWindow(ImportViewModel viewModel, IntPtr parentHwnd) : base(parentHwnd)
        {
            ViewModel = viewModel;
            ViewModel.RequestCloseDialog += OnRequestCloseWindow;
            DataContext = ViewModel;
            Title = Properties.Resources.QueryConfigurationLabel;
            SizeToContent = SizeToContent.WidthAndHeight;
            Content = buildContent();
        }

        internal ImportViewModel ViewModel { get; }

        private static UIElement buildContent()
        {
            var name = new TextBox { Width = 360, Margin = new Thickness(0, 4, 0, 12) };
            name.SetBinding(TextBox.TextProperty, new Binding("SelectedQuery.Name") { UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
            var ok = new Button { Content = Properties.Resources.General_ButtonOK, MinWidth = 80, IsDefault = true, Margin = new Thickness(0, 0, 8, 0) };
            ok.SetBinding(Button.CommandProperty, new Binding(nameof(ImportViewModel.OkCommand)));
            var cancel = new Button { Content = Properties.Resources.General_ButtonCancel, MinWidth = 80, IsCancel = true };
            cancel.SetBinding(Button.CommandProperty, new Binding(nameof(ImportViewModel.CancelCommand)));
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);
            var panel = new StackPanel { Margin = new Thickness(16) };
            panel.Children.Add(new TextBlock { Text = Properties.Resources.QueryNameTitle });
            panel.Children.Add(name);
            panel.Children.Add(buttons);
            return panel;
        }

        private void OnRequestCloseWindow(object sender, RequestCloseDialogEventArgs e)
        {
            DialogResult = e.DialogResult;
        }
    }
}
