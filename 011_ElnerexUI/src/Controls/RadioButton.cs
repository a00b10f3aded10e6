using System.ComponentModel;

namespace Elnerex.UI.Controls
{
	/// <summary>
	/// A Windows Forms radio button whose auto size mode can be set, so an auto-sized button also
	/// shrinks when its text gets shorter.
	/// </summary>
	public class RadioButton : System.Windows.Forms.RadioButton
	{
		public enum ButtonAutoSizeMode
		{
			GrowOnly,
			GrowAndShrink
		}

		[Browsable(true)]
		[DefaultValue(ButtonAutoSizeMode.GrowOnly)]
		public ButtonAutoSizeMode AutoSizeMode
		{
			get
			{
				return GetAutoSizeMode() == System.Windows.Forms.AutoSizeMode.GrowAndShrink ? ButtonAutoSizeMode.GrowAndShrink : ButtonAutoSizeMode.GrowOnly;
			}
			set
			{
				SetAutoSizeMode(value == ButtonAutoSizeMode.GrowAndShrink ? System.Windows.Forms.AutoSizeMode.GrowAndShrink : System.Windows.Forms.AutoSizeMode.GrowOnly);
			}
		}
	}
}
