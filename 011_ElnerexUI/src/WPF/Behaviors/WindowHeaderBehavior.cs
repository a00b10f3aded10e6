/*
 * Hides or shows a Window's minimize button, maximize button and caption by changing Win32
 * window-style bits. When given a Window and a bool, each attached-property callback queues a
 * one-shot SourceInitialized handler, because the native handle from WindowInteropHelper exists
 * only once that event fires. The handler removes itself and passes the matching bit to
 * WinApi.ModifyStyle. The three callbacks share the same shape and differ only in the constant.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace Elnerex.UI.WPF.Behaviors
{
    /// <summary>
    /// Defines WPF attached <see cref="DependencyProperty"/> for <see cref="Window"/> header visibility.
    /// </summary>
    /// <remarks>For simplicity a single <see cref="Control"/> element type is used for all properties.</remarks>
    public static class WindowHeaderBehavior
    {
        #region Dependency Properties

        /// <summary>
        /// Defaults to true, so the callback runs only when a Window sets the value to false or
        /// back again, and nothing is queued for windows that never set it.
        /// </summary>
        public static readonly DependencyProperty MinimizeButtonProperty =
            DependencyProperty.RegisterAttached("MinimizeButton", typeof(bool), typeof(WindowHeaderBehavior),
                new PropertyMetadata(true, OnMinimizeButtonPropertyChanged));

        public static readonly DependencyProperty MaximizeButtonProperty =
            DependencyProperty.RegisterAttached("MaximizeButton", typeof(bool), typeof(WindowHeaderBehavior),
                new PropertyMetadata(true, OnMaximizeButtonPropertyChanged));

        public static readonly DependencyProperty CaptionProperty =
            DependencyProperty.RegisterAttached("Caption", typeof(bool), typeof(WindowHeaderBehavior),
                new PropertyMetadata(true, OnCaptionPropertyChanged));

        #endregion

        #region Property Accessors

        /// <summary>
        /// Accessors take Control, which Window derives from; the callbacks ignore any other
        /// control.
        /// </summary>
        public static bool GetMinimizeButton(Control control)
        {
            return (bool)control.GetValue(MinimizeButtonProperty);
        }

        public static void SetMinimizeButton(Control control, bool value)
        {
            control.SetValue(MinimizeButtonProperty, value);
        }

        public static bool GetMaximizeButton(Control control)
        {
            return (bool)control.GetValue(MaximizeButtonProperty);
        }

        public static void SetMaximizeButton(Control control, bool value)
        {
            control.SetValue(MaximizeButtonProperty, value);
        }

        public static bool GetCaption(Control control)
        {
            return (bool)control.GetValue(CaptionProperty);
        }

        public static void SetCaption(Control control, bool value)
        {
            control.SetValue(CaptionProperty, value);
        }

        #endregion

        #region Private Members

        private const int MinimumBox = 0x20000;

        private const int MaximizeBox = 0x10000;

        /// <summary>
        /// Combines two style bits, 0x800000 and 0x400000, so showing or hiding the caption changes
        /// both together.
        /// </summary>
        private const int CaptionStyle = 0xC00000;

        private static void OnMinimizeButtonPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (!(obj is Window window) || !(args.NewValue is bool))
            {
                return;
            }

            // True puts the bit in the third argument of ModifyStyle and false puts it in the
            // second, with 0 in the other slot, so each call names the bit in exactly one slot.
            bool addStyle = (bool)args.NewValue;
            // Declared as null first so the lambda can refer to itself and unsubscribe.
            EventHandler handler = null;

            handler = (s, e) =>
            {
                // Unsubscribing on the first run keeps the style change from repeating if the
                // event were raised again and releases the closure over the window.
                window.SourceInitialized -= handler;
                WinApi.ModifyStyle(new WindowInteropHelper(window).Handle, addStyle ? 0 : MinimumBox, addStyle ? MinimumBox : 0);
            };

            window.SourceInitialized += handler;
        }
        
        private static void OnMaximizeButtonPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (!(obj is Window window) || !(args.NewValue is bool))
            {
                return;
            }

            bool addStyle = (bool)args.NewValue;
            EventHandler handler = null;

            handler = (s, e) =>
            {
                window.SourceInitialized -= handler;
                WinApi.ModifyStyle(new WindowInteropHelper(window).Handle, addStyle ? 0 : MaximizeBox, addStyle ? MaximizeBox : 0);
            };

            window.SourceInitialized += handler;
        }
        
        private static void OnCaptionPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            // Same guard as the other callbacks: a target that is not a Window, or a value that is
            // not a bool, does nothing.
            if (!(obj is Window window) || !(args.NewValue is bool))
			{
                return;
            }

            bool addStyle = (bool)args.NewValue;
            EventHandler handler = null;

            handler = (s, e) =>
            {
                window.SourceInitialized -= handler;
                WinApi.ModifyStyle(new WindowInteropHelper(window).Handle, addStyle ? 0 : CaptionStyle, addStyle ? CaptionStyle : 0);
            };

            window.SourceInitialized += handler;
        }
        #endregion
    }
}
