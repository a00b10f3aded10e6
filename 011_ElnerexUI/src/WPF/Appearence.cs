using System;
using System.Linq;
using System.Windows;
using System.Windows.Interop;

namespace Elnerex.UI.WPF
{
	/// <summary>
	/// Sets up WPF inside a host that is no WPF application, and places dialogs on native owners.
	/// </summary>
	public static class Appearence
	{
		private const string c_themeUri = "pack://application:,,,/MmAddInUI;component/src/WPF/Themes/Theme.xaml";

		/// <summary>
		/// Creates the application object when the host has none (kept until the host ends) and
		/// merges the shared styles, e.g. the one of <see cref="Controls.BaseWindow"/>, into its
		/// resources once.
		/// </summary>
		public static void InitializeUi()
		{
			if (Application.Current == null)
			{
				new Application { ShutdownMode = ShutdownMode.OnExplicitShutdown };
			}

			var themeUri = new Uri(c_themeUri);
			var dictionaries = Application.Current.Resources.MergedDictionaries;
			if (!dictionaries.Any(dictionary => dictionary.Source == themeUri))
			{
				dictionaries.Add(new ResourceDictionary { Source = themeUri });
			}
		}

		/// <summary>
		/// Makes the native window the owner of the WPF window and centres the window on it when
		/// shown.
		/// </summary>
		public static void CenterInOwner(Window window, IntPtr ownerHwnd)
		{
			new WindowInteropHelper(window).Owner = ownerHwnd;
			window.WindowStartupLocation = WindowStartupLocation.CenterOwner;
		}
	}
}
