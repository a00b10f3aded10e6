using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;

namespace Elnerex.UI.WPF
{
	/// <summary>
	/// What a view model may ask of the dialog that shows it: its icon, its dispatcher, a message
	/// box owned by it, and word when it closes.
	/// </summary>
	public interface IDialogService
	{
		event EventHandler Closed;

		event EventHandler Idle;

		event EventHandler Ready;

		ImageSource Icon { get; set; }

		Dispatcher Dispatcher { get; }

		Task<MessageBoxResult> ShowMessageBoxAsync(string message, string title, MessageBoxButton buttons);
	}
}
