/*
 * Modal confirmation window whose message, optional details, button captions and confirm-button
 * look are dependency properties that the XAML can bind to. Each property falls back to its paired
 * constant when the caller sets nothing, and pressing confirm ends the dialog with a true result.
 */
using Elnerex.UI.WPF.Controls;
using System;
using System.Windows;
using Wpf.Ui.Controls;
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public partial class TodoConfirmationWindow : BaseWindow
    {
        /// <summary>
        /// The parent window handle is forwarded to the base window and defaults to zero when the
        /// caller omits it.
        /// </summary>
        public TodoConfirmationWindow(nint parentHwnd = default(nint))
            : base(parentHwnd)
        {
            InitializeComponent();
        }

        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        public string? Details
        {
            get { return (string?)GetValue(DetailsProperty); }
            set { SetValue(DetailsProperty, value); }
        }

        public string ConfirmText
        {
            get { return (string)GetValue(ConfirmTextProperty); }
            set { SetValue(ConfirmTextProperty, value); }
        }
        public ControlAppearance ConfirmAppearence
        {
            get { return (ControlAppearance)GetValue(ConfirmAppearenceProperty); }
            set { SetValue(ConfirmAppearenceProperty, value); }
        }

        public string CancelText
        {
            get { return (string)GetValue(CancelTextProperty); }
            set { SetValue(CancelTextProperty, value); }
        }

        /// <summary>
        /// These constants are the registered defaults below. A caller that sets only Message still
        /// gets Ok and Cancel as button captions, and Details reads the text Details rather than
        /// null unless it is set explicitly.
        /// </summary>
        public const string MessagePropertyDefault = "Message";
        public const string DetailsPropertyDefault = "Details";
        public const string CancelTextPropertyDefault = "Cancel";
        public const string ConfirmTextPropertyDefault = "Ok";
        /// <summary>
        /// Primary is the look the confirm button gets unless ConfirmAppearence is set.
        /// </summary>
        public const ControlAppearance ConfirmAppearencePropertyDefault = ControlAppearance.Primary;
        public static readonly DependencyProperty MessageProperty =
            DependencyProperty.Register("Message", typeof(string), typeof(TodoConfirmationWindow),
                new UIPropertyMetadata(MessagePropertyDefault));
        public static readonly DependencyProperty DetailsProperty =
            DependencyProperty.Register("Details", typeof(string), typeof(TodoConfirmationWindow),
                new UIPropertyMetadata(DetailsPropertyDefault));
        public static readonly DependencyProperty ConfirmTextProperty =
            DependencyProperty.Register("ConfirmText", typeof(string), typeof(TodoConfirmationWindow),
            new UIPropertyMetadata(ConfirmTextPropertyDefault));

        public static readonly DependencyProperty ConfirmAppearenceProperty =
            DependencyProperty.Register("ConfirmAppearence", typeof(ControlAppearance), typeof(TodoConfirmationWindow),
                new UIPropertyMetadata(ConfirmAppearencePropertyDefault));

        public static readonly DependencyProperty CancelTextProperty =
            DependencyProperty.Register("CancelText", typeof(string), typeof(TodoConfirmationWindow),
                new UIPropertyMetadata(CancelTextPropertyDefault));

        /// <summary>
        /// Setting DialogResult to true closes a window shown with ShowDialog and makes that call
        /// return true; on a window opened with Show, WPF throws here instead.
        /// </summary>
        private void OnConfirmClick(Object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
