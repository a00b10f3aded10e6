/*
 * Code-behind for a user control that displays bindable error details in DetailsText and raises
 * Cancel from its OnCancel handler.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Interaction logic for JiraErrorInfoControl.xaml
    /// </summary>
    public partial class JiraErrorInfoControl : UserControl
    {
        /// <summary>
        /// Registered with an empty-string default, so an unset DetailsText reads as empty rather
        /// than null.
        /// </summary>
        public static readonly DependencyProperty DetailsTextProperty =
            DependencyProperty.Register(
                "DetailsText",
                typeof(string),
                typeof(JiraErrorInfoControl),
                new UIPropertyMetadata(string.Empty));

        [Bindable(true)]
        public string DetailsText
        {
            get { return (string)GetValue(DetailsTextProperty); }
            set { SetValue(DetailsTextProperty, value); }
        }

        public event EventHandler Cancel;

        public JiraErrorInfoControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Passes the routed event args on as the EventArgs of Cancel; with no subscriber nothing
        /// is raised.
        /// </summary>
        private void OnCancel(object sender, RoutedEventArgs e)
        {
            Cancel?.Invoke(this, e);
        }
    }
}
