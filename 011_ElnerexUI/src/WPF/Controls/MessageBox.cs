/*
 * Shows a WPF UI message box through the standard WPF MessageBoxButton and MessageBoxResult types.
 * Each button set is laid out across the dialog's primary, secondary and close buttons with
 * localized labels, and the dialog is awaited. Its result is then translated back to the standard
 * result type. An owner is set only when a parent window is given. The overload without a parent
 * passes null.
 */
using System.Threading.Tasks;
using System.Windows;
using wpfui = Wpf.Ui.Controls;

namespace Elnerex.UI.WPF.Controls
{
	public static class MessageBox
	{
		public async static Task<MessageBoxResult> ShowMessageBoxAsync(Window parent, string message, string title,
			MessageBoxButton buttons)
		{
			var msgBox = new wpfui.MessageBox
			{
				Title = title,
				Content = message
			};

			if (parent is not null)
			{
				msgBox.Owner = parent;
			}

			// OK uses only the close button. OKCancel puts OK on primary and Cancel on close.
			// YesNoCancel puts Yes on primary, No on secondary and Cancel on close. YesNo puts Yes
			// on primary and No on close, so the secondary button is enabled only for YesNoCancel.
			switch (buttons)
			{
				case MessageBoxButton.OK:
					msgBox.IsPrimaryButtonEnabled = false;
					msgBox.IsSecondaryButtonEnabled = false;
					msgBox.CloseButtonText = Properties.Resources.Button_OK;
					break;
				case MessageBoxButton.OKCancel:
					msgBox.IsPrimaryButtonEnabled = true;
					msgBox.PrimaryButtonText = Properties.Resources.Button_OK;
					msgBox.IsSecondaryButtonEnabled = false;
					msgBox.CloseButtonText = Properties.Resources.Button_Cancel;
					break;
				case MessageBoxButton.YesNoCancel:
					msgBox.IsPrimaryButtonEnabled = true;
					msgBox.PrimaryButtonText = Properties.Resources.Button_Yes;
					msgBox.IsSecondaryButtonEnabled = true;
					msgBox.SecondaryButtonText = Properties.Resources.Button_No;
					msgBox.CloseButtonText = Properties.Resources.Button_Cancel;
					break;
				case MessageBoxButton.YesNo:
					msgBox.IsPrimaryButtonEnabled = true;
					msgBox.PrimaryButtonText = Properties.Resources.Button_Yes;
					msgBox.IsSecondaryButtonEnabled = false;
					msgBox.CloseButtonText = Properties.Resources.Button_No;
					break;
			}

			var result = await msgBox.ShowDialogAsync();

			// Any dialog result that none of the cases below match comes back as None.
			var msgResult = MessageBoxResult.None;

			// The close button gives None, which is mapped to Cancel or No when the close button
			// carries that choice.
			switch (result)
			{
				case wpfui.MessageBoxResult.Primary:
					// For example, YesNo with primary gives Yes, and OKCancel with primary gives
					// OK. For OK alone the primary button is disabled, so this case is not
					// reached.
					msgResult = buttons == MessageBoxButton.YesNo || buttons == MessageBoxButton.YesNoCancel ? MessageBoxResult.Yes : MessageBoxResult.OK;
					break;
				case wpfui.MessageBoxResult.Secondary:
					msgResult = buttons == MessageBoxButton.YesNo || buttons == MessageBoxButton.YesNoCancel ? MessageBoxResult.No : MessageBoxResult.Cancel;
					break;
				case wpfui.MessageBoxResult.None:
					// With OK alone, pressing its close-button OK still returns None, not OK.
					msgResult = buttons == MessageBoxButton.YesNo ? MessageBoxResult.No
						: buttons == MessageBoxButton.OKCancel || buttons == MessageBoxButton.YesNoCancel ? MessageBoxResult.Cancel
						: MessageBoxResult.None;
					break;
			}

			return msgResult;
		}

		public async static Task<MessageBoxResult> ShowMessageBoxAsync(string message, string title, MessageBoxButton buttons)
		{
			return await ShowMessageBoxAsync(null, message, title, buttons);
		}
	}
}
