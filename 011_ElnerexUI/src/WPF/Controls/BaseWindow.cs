/*
 * A base WPF window that also serves as an IDialogService, forwarding the interface's Closed, Icon
 * and Dispatcher members to the window's own. The parameterless constructor sets up the style, a
 * one-shot Loaded handler and a thread-idle subscription, and the handle-taking constructor runs
 * it before attaching a native owner. Ready fires once on first load. Idle fires each time the
 * dispatcher thread goes idle while the window is open. Message boxes go through the static
 * MessageBox helper with this window as owner.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using Wpf.Ui.Appearance;
using MessageBoxResult = Wpf.Ui.Controls.MessageBoxResult;

namespace Elnerex.UI.WPF.Controls
{
	public class BaseWindow : Window, IDialogService
	{
		/// <summary>
		/// Created in the constructor so that an owner can be set from a raw native handle rather
		/// than from a WPF Window.
		/// </summary>
		protected WindowInteropHelper WindowInterop { get; set; }

		public event EventHandler Idle;

		public event EventHandler Ready;

		event EventHandler IDialogService.Closed
		{
			add
			{
				this.Closed += value;
			}
			remove
			{
				this.Closed -= value;
			}
		}

		ImageSource IDialogService.Icon
		{
			get
			{
				return this.Icon;
			}
			set
			{
				this.Icon = value;
			}
		}

		Dispatcher IDialogService.Dispatcher
		{
			get
			{
				return this.Dispatcher;
			}
		}

		/// <summary>
		/// Runs once, before the first BaseWindow of any derived type is constructed.
		/// </summary>
		static BaseWindow()
		{
			Appearence.InitializeUi();
		}

		public BaseWindow()
		{
			this.WindowInterop = new WindowInteropHelper(this);

			// The style key is typeof(BaseWindow), not the runtime type, so derived windows get
			// the base window's style instead of looking for one keyed by their own class.
			this.SetResourceReference(StyleProperty, typeof(BaseWindow));

			this.Loaded += OnLoaded;
			// ThreadIdle is static, so this subscription is removed when the window closes to
			// keep the window from staying reachable and raising Idle.
			System.Windows.Interop.ComponentDispatcher.ThreadIdle += OnRunIdle;
			this.Closed += (s, args) => System.Windows.Interop.ComponentDispatcher.ThreadIdle -= OnRunIdle;
		}

		/// <summary>
		/// A context button's handler: its menu opens on a plain click.
		/// </summary>
		protected void OnContextMenuButtonClick(object sender, RoutedEventArgs e)
		{
			if (sender is FrameworkElement button && button.ContextMenu != null)
			{
				button.ContextMenu.PlacementTarget = button;
				button.ContextMenu.IsOpen = true;
			}
		}

		/// <summary>
		/// A zero handle leaves the window unowned and uncentred.
		/// </summary>
		public BaseWindow(IntPtr parentHwnd) : this()
		{
			if (parentHwnd == IntPtr.Zero)
				return;
			this.WindowInterop.Owner = parentHwnd;
			Appearence.CenterInOwner(this, parentHwnd);
		}

		public async Task<System.Windows.MessageBoxResult> ShowMessageBoxAsync(string message, string title, System.Windows.MessageBoxButton buttons)
		{
			return await MessageBox.ShowMessageBoxAsync(this, message, title, buttons);
		}

		void OnLoaded(object sender, RoutedEventArgs e)
		{
			// Unsubscribing first means Ready is raised at most once per window, even if Loaded
			// fires again.
			this.Loaded -= this.OnLoaded;

			this.BorderThickness = new Thickness(0);
			this.Ready?.Invoke(this, e);
		}

		void OnRunIdle(object sender, EventArgs e)
		{
			this.Idle?.Invoke(this, e);
		}
	}
}
