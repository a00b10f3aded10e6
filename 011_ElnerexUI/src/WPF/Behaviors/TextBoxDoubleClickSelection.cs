/*
 * Makes a double click select the whole content of a TextBox or PasswordBox. When the attached
 * Enabled property becomes true, a PreviewMouseDoubleClick handler is added that marks the event
 * handled and calls SelectAll. Other element types are ignored.
 */
using System.Windows;
using System.Windows.Controls;

namespace Elnerex.UI.WPF.Behaviors
{
    /// <summary>
    /// Handles the double click event of the <see cref="TextBox"/> and <see cref="PasswordBox"/> elements
    /// by selecting the full text.
    /// </summary>
    public class TextBoxDoubleClickSelection
    {
        #region Dependency Properties

        /// <summary>
        /// Registered with only a change callback, so the default value is false and the callback
        /// first runs when true is assigned.
        /// </summary>
        public static readonly DependencyProperty EnabledProperty = DependencyProperty.RegisterAttached(
            "Enabled",
            typeof(bool),
            typeof(TextBoxDoubleClickSelection),
            new FrameworkPropertyMetadata(OnDoubleClickSelectionEnabledChanged)
        );

        #endregion

        #region Property Accessors

        public static void SetEnabled(DependencyObject dependencyObject, bool enabled)
        {
            dependencyObject.SetValue(EnabledProperty, enabled);
        }

        public static bool GetEnabled(DependencyObject dependencyObject)
        {
            return (bool) dependencyObject.GetValue(EnabledProperty);
        }

        #endregion

        #region Private Members

        private static void OnDoubleClickSelectionEnabledChanged(
            DependencyObject dependencyObject, DependencyPropertyChangedEventArgs args)
        {
            // Only a change to true does any work; a false value adds nothing.
            if ((bool)args.NewValue)
            {
                if (dependencyObject is TextBox textField)
                {
                    textField.PreviewMouseDoubleClick += (sender, e) =>
                    {
                        e.Handled = true;
                        // The control is read back from sender rather than the captured variable;
                        // both refer to the element the handler was added to.
                        if (sender is TextBox textBox)
                        {
                            textBox.SelectAll();
                        }
                    };
                }
                else if (dependencyObject is PasswordBox passwordField)
                {
                    // PasswordBox is checked separately because it does not derive from TextBox
                    // but has its own SelectAll.
                    passwordField.PreviewMouseDoubleClick += (sender, e) =>
                    {
                        e.Handled = true;
                        if (sender is PasswordBox passwordBox)
                        {
                            passwordBox.SelectAll();
                        }
                    };
                }
            }
        }

        #endregion
    }
}
