using System.Windows;
using System.Windows.Controls;

namespace Elnerex.UI.WPF.Behaviors
{
    /// <summary>
    /// An attached behavior used to disable the context menu of a <see cref="FrameworkElement"/>.
    /// </summary>
    public class ContextMenuElementBehavior
    {
        #region Dependency Properties

        /// <summary>
        /// The default is true, and the handler is attached only when the value becomes false. This
        /// works on any FrameworkElement, not just combo boxes.
        /// </summary>
        public static readonly DependencyProperty EnabledProperty = 
            DependencyProperty.RegisterAttached(
                "Enabled", 
                typeof(bool), 
                typeof(ContextMenuElementBehavior),
                new UIPropertyMetadata(true, OnComboBoxMenuEnabledChanged));
        
        #endregion

        /// <summary>
        /// Enables or disables the context menu.
        /// </summary>
        /// <param name="dependencyObject"></param>
        /// <param name="enabled"><c>true</c> to enable the context menu, <c>false</c> otherwise.</param>
        public static void SetEnabled(DependencyObject dependencyObject, bool enabled)
        {
            dependencyObject.SetValue(EnabledProperty, enabled);
        }

        /// <summary>
        /// Determines if the context menu is enabled.
        /// </summary>
        /// <param name="dependencyObject"></param>
        /// <returns><c>true</c> if the context menu is enabled, <c>false</c> otherwise;</returns>
        public static bool GetEnabled(DependencyObject dependencyObject)
        {
            return (bool)dependencyObject.GetValue(EnabledProperty);
        }

        private static void OnComboBoxMenuEnabledChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            // Targets that are not a FrameworkElement are ignored.
            if (sender is FrameworkElement element)
            {
                if ((bool)args.NewValue)
                {
                    // Removing a handler that was never added is a no-op. The callback runs only
                    // on real value changes, so the handler is never added twice.
                    element.ContextMenuOpening -= OnContextMenuOpening;
                }
                else
                {
                    element.ContextMenuOpening += OnContextMenuOpening;
                }
            }
        }

        private static void OnContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // Marking the event handled stops the menu from opening.
            e.Handled = true;
        }
    }
}
