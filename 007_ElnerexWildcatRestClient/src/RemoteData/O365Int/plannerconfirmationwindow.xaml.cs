/*
 * A modal confirmation or message dialog whose message, details, button texts and confirm-button
 * appearance are WPF dependency properties, so the window's markup can bind to them. The caller
 * sets these properties, then calls ShowDialog and reads true when the confirm button was clicked.
 * Each property falls back to its public default constant while it is not set.
 */
using Wpf.Ui.Controls;
using Elnerex.UI.WPF.Controls;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// PlannerConfirmationWindow implements the standard 'confirmation' dialog box.
    /// </summary>
    [SuppressMessage("Microsoft.Performance", "CA1812")]
    public partial class PlannerConfirmationWindow : BaseWindow
    {
        /// <summary>
        /// Default values given to the dependency property metadata below. They show whenever a
        /// caller leaves the matching property unset.
        /// </summary>
        public const string MessagePropertyDefault = "Message";
        public const string DetailsPropertyDefault = "Details";
        public const string CancelTextPropertyDefault = "Cancel";
        public const string ConfirmTextPropertyDefault = "Ok";
        /// <summary>
        /// Primary is the confirm button's default look. Callers pass Caution or Danger for error
        /// and delete prompts.
        /// </summary>
        public const ControlAppearance ConfirmAppearencePropertyDefault = ControlAppearance.Primary;

        /// <summary>
        /// parentHwnd goes to BaseWindow; the default value of zero is passed through when no
        /// parent handle is given.
        /// </summary>
        public PlannerConfirmationWindow(nint parentHwnd = default) : base(parentHwnd)
        {
            InitializeComponent();
        }
        public string Message
        {
            get => (string)GetValue(MessageProperty);
            // The CLR wrappers only call GetValue and SetValue, so bindings and styles that set
            // the dependency property directly skip these accessors.
            set => SetValue(MessageProperty, value);
        }
        public string Details
        {
            get => (string)GetValue(DetailsProperty);
            set => SetValue(DetailsProperty, value);
        }
        public string ConfirmText
        {
            get => (string)GetValue(ConfirmTextProperty);
            set => SetValue(ConfirmTextProperty, value);
        }
        public ControlAppearance ConfirmAppearence
        {
            get => (ControlAppearance)GetValue(ConfirmAppearenceProperty);
            set => SetValue(ConfirmAppearenceProperty, value);
        }
        public string CancelText
        {
            get => (string)GetValue(CancelTextProperty);
            set => SetValue(CancelTextProperty, value);
        }
        #region event handlers
        private void OnConfirmClick(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult on a window shown with ShowDialog closes it and makes
            // ShowDialog return true, which callers treat as confirmation.
            DialogResult = true;
        }
        #endregion event handlers 
        #region dependency properties
        /// <summary>
        /// The registration name comes from nameof, so it stays matched to the wrapper property.
        /// </summary>
        public static readonly DependencyProperty MessageProperty =
            DependencyProperty.Register(nameof(Message),
                                        typeof(string),
                                        typeof(PlannerConfirmationWindow),
                                        new UIPropertyMetadata(MessagePropertyDefault)
            );
        public static readonly DependencyProperty DetailsProperty =
            DependencyProperty.Register(nameof(Details),
                                        typeof(string),
                                        typeof(PlannerConfirmationWindow),
                                        new UIPropertyMetadata(DetailsPropertyDefault)
            );
        public static readonly DependencyProperty ConfirmTextProperty =
            DependencyProperty.Register(nameof(ConfirmText),
                                        typeof(string),
                                        typeof(PlannerConfirmationWindow),
                                        new UIPropertyMetadata(ConfirmTextPropertyDefault)
            );
        public static readonly DependencyProperty ConfirmAppearenceProperty =
            DependencyProperty.Register(nameof(ConfirmAppearence),
                                        typeof(ControlAppearance),
                                        typeof(PlannerConfirmationWindow),
                                        new UIPropertyMetadata(ConfirmAppearencePropertyDefault)
            );
        public static readonly DependencyProperty CancelTextProperty =
            DependencyProperty.Register(nameof(CancelText),
                                        typeof(string),
                                        typeof(PlannerConfirmationWindow),
                                        new UIPropertyMetadata(CancelTextPropertyDefault)
            );
        #endregion dependency properties
    }
}
