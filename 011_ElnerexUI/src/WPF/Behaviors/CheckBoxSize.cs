/*
 * Declares three double-valued attached properties (height, width and icon size) that can be set
 * on any DependencyObject and read back through the static Get and Set pairs. No change callbacks
 * are registered, so setting a value triggers nothing in this class; only code that binds to or
 * reads the properties reacts.
 */
using System.Windows;
using System.Diagnostics.CodeAnalysis;

namespace Elnerex.UI.WPF.Behaviors
{
    public class CheckBoxSize
    {
        #region Dependency Properties

        /// <summary>
        /// Reads as 22 through DefaultCheckBoxHeight on any element where it was never set.
        /// </summary>
        public static readonly DependencyProperty CheckBoxHeightProperty =
            DependencyProperty.RegisterAttached(
                "CheckBoxHeight",
                typeof(double),
                typeof(CheckBoxSize),
                new UIPropertyMetadata(DefaultCheckBoxHeight)
            );

        public static readonly DependencyProperty CheckBoxWidthProperty =
            DependencyProperty.RegisterAttached(
                "CheckBoxWidth",
                typeof(double),
                typeof(CheckBoxSize),
                new UIPropertyMetadata(DefaultCheckBoxHeight)
            );

        /// <summary>
        /// Reads as 14 through DefaultCheckBoxIconSize when never set.
        /// </summary>
        public static readonly DependencyProperty CheckBoxIconSizeProperty =
            DependencyProperty.RegisterAttached(
                "CheckBoxIconSize",
                typeof(double),
                typeof(CheckBoxSize),
                new UIPropertyMetadata(DefaultCheckBoxIconSize)
            );

        #endregion
    
        #region Property Accessors

        /// <summary>
        /// The cast relies on the stored value being a double, which the registered property type
        /// enforces when SetValue is called.
        /// </summary>
        public static double GetCheckBoxHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(CheckBoxHeightProperty);
        }

        public static void SetCheckBoxHeight(DependencyObject obj, double value)
        {
            obj.SetValue(CheckBoxHeightProperty, value);
        }

        public static double GetCheckBoxWidth(DependencyObject obj)
        {
            return (double) obj.GetValue(CheckBoxWidthProperty);
        }

        public static void SetCheckBoxWidth(DependencyObject obj, double value)
        {
            obj.SetValue(CheckBoxWidthProperty, value);
        }

        public static double GetCheckBoxIconSize(DependencyObject obj)
        {
            return (double) obj.GetValue(CheckBoxIconSizeProperty);
        }

        public static void SetCheckBoxIconSize(DependencyObject obj, double value)
        {
            obj.SetValue(CheckBoxIconSizeProperty, value);
        }

        #endregion

        #region Private Members

        /// <summary>
        /// Used as a default in the metadata above; constants are compile-time values, so declaring
        /// them after the static fields that use them is fine.
        /// </summary>
        private const double DefaultCheckBoxHeight = 22;

        private const double DefaultCheckBoxIconSize = 14;

        #endregion
    }
}
