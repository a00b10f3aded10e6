/*
 * Keeps a ListBox scrolled to its first selected item. Setting Enable to true hooks
 * SelectionChanged and IsVisibleChanged, and both handlers call ScrollIntoFirstSelectedItem, which
 * scrolls to index 0 of SelectedItems. Setting it back to false unhooks the same static handlers.
 */
using System.Windows;
using System.Windows.Controls;

namespace Elnerex.UI.WPF.Behaviors
{
    /// <summary>
    /// An attached behaviors that ensures that the first selected
    /// <see cref="ListBox"/> item is always visible.
    /// </summary>
    public static class ListBoxEnsureVisible
    {
        #region Dependency Properties

        /// <summary>
        /// Defaults to false; WPF calls the change callback only when the value actually changes,
        /// so assigning true twice does not subscribe twice.
        /// </summary>
        public static readonly DependencyProperty EnableProperty =
            DependencyProperty.RegisterAttached(
                "Enable",
                typeof(bool),
                typeof(ListBoxEnsureVisible), 
                new UIPropertyMetadata(false, OnEnablePropertyChanged));

        #endregion

        #region Property Accessors

        /// <summary>
        /// Typed on Control so it can be set on any control, but only a ListBox reacts in the
        /// change callback.
        /// </summary>
        public static bool GetEnable(Control control)
        {
            return (bool) control.GetValue(EnableProperty);
        }

        public static void SetEnable(Control control, bool value)
        {
            control.SetValue(EnableProperty, value);
        }

        #endregion

        #region Private Members

        private static void OnEnablePropertyChanged(DependencyObject dependencyObject,
            DependencyPropertyChangedEventArgs args)
        {
            if (dependencyObject is ListBox listBox)
            {
                var newValue = (bool)args.NewValue;

                if (newValue)
                {
                    listBox.SelectionChanged += OnSelectionChanged;
                    // Fires on visibility changes in either direction, so becoming visible applies
                    // the scroll again.
                    listBox.IsVisibleChanged += OnVisibleChanged;
                }
                else
                {
                    listBox.SelectionChanged -= OnSelectionChanged;
                    listBox.IsVisibleChanged -= OnVisibleChanged;
                }
            }
        }

        private static void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ScrollIntoFirstSelectedItem(sender);
        }

        private static void OnVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            ScrollIntoFirstSelectedItem(sender);
        }

        private static void ScrollIntoFirstSelectedItem(object sender)
        {
            if (!(sender is ListBox listBox))
            {
                return;
            }

            var selectedItems = listBox.SelectedItems;
            // With an empty selection nothing scrolls and the current position is kept.
            if (selectedItems.Count > 0)
            {
                listBox.ScrollIntoView(selectedItems[0]);
            }
        }

        #endregion
    }
}
