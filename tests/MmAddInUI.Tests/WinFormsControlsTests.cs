/*
 * Puts the Elnerex WinForms controls on real forms and checks their behaviour. It covers
 * MenuButton's menu on mouse-down and its preferred width, CheckBox wrapping, ListView's last-key
 * tracking and column measuring, and MessageBox's buttons and results. Two small subclasses expose
 * protected handlers so the tests can call them without real input. Because MessageBox.Show blocks
 * until the box closes, OnNextForm presses a button from a timer that runs inside the box's own
 * message loop.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Elnerex.UI.Controls;
using Xunit;
using ListView = Elnerex.UI.Controls.ListView;
using MessageBox = Elnerex.UI.Controls.MessageBox;

namespace MmAddInUI.Tests
{
	public class WinFormsControlsTests
	{
		private class PressableMenuButton : MenuButton
		{
			/// <summary>
			/// Calls the protected OnMouseDown with one click at (5, 5) for the given button.
			/// </summary>
			public void Press(MouseButtons button) => OnMouseDown(new MouseEventArgs(button, 1, 5, 5, 0));
		}

		private class EditableListView : ListView
		{
			/// <summary>
			/// Raises AfterLabelEdit for item 0 with label "x", as when a label edit ends.
			/// </summary>
			public void EndLabelEdit() => OnAfterLabelEdit(new LabelEditEventArgs(0, "x"));
		}

		/// <summary>Runs <paramref name="act"/> on the form that opens next, from the message loop.</summary>
		private static void OnNextForm(Action<Form> act)
		{
			// A WinForms timer ticks on the UI thread, including inside the modal loop of
			// MessageBox.Show. Each tick looks for the most recently opened modal form and returns
			// until one exists.
			var timer = new Timer { Interval = 300 };
			timer.Tick += (s, e) =>
			{
				var form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal);
				if (form == null)
					return;
				// The timer is disposed before act runs, so act runs once even if it opens another
				// form.
				timer.Dispose();
				act(form);
			};
			timer.Start();
		}

		/// <summary>
		/// Searches depth first: each child either is a Button or is searched in turn; the result
		/// is the first button with that exact text, or null.
		/// </summary>
		private static Button FindButton(Control parent, string text) =>
			parent.Controls.Cast<Control>().Select(c => c as Button ?? FindButton(c, text)).FirstOrDefault(b => b?.Text == text);

		[Fact]
		public void MenuButtonOpensItsMenuOnLeftMouseDownOnly()
		{
			using (var form = new Form())
			using (var menu = new ContextMenuStrip())
			{
				menu.Items.Add("Text");
				var button = new PressableMenuButton { Text = "Data Type", Menu = menu, ShowMenuArrow = true };
				form.Controls.Add(button);
				form.Show();

				// A right press leaves the menu hidden; a left press shows it once DoEvents has
				// processed the pending messages.
				button.Press(MouseButtons.Right);
				Assert.False(menu.Visible);
				button.Press(MouseButtons.Left);
				Application.DoEvents();
				Assert.True(menu.Visible);
				menu.Close();
			}
		}

		[Fact]
		public void MenuButtonMakesRoomForTheArrowOnlyWhenItDrawsIt()
		{
			using (var menu = new ContextMenuStrip())
			{
				var plain = new MenuButton { Text = "Data Type", AutoSize = true, ShowMenuArrow = true };
				var withMenu = new MenuButton { Text = "Data Type", AutoSize = true, ShowMenuArrow = true, Menu = menu };
				var shrunk = new Button { Text = "Data Type", AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink };
				int plainWidth = plain.GetPreferredSize(Size.Empty).Width;
				// The arrow needs 14 pixels beside the text, measured without the button's size as a floor.
				Assert.Equal(new Button { Text = "Data Type", AutoSize = true }.GetPreferredSize(Size.Empty).Width, plainWidth);
				// With a Menu, the width is the larger of the plain width and the shrink-to-fit
				// text width plus 14. If the shrunk width were 60 and the plain width 75, the
				// result is max(75, 74) = 75.
				Assert.Equal(Math.Max(plainWidth, shrunk.GetPreferredSize(Size.Empty).Width + 14), withMenu.GetPreferredSize(Size.Empty).Width);
			}
		}

		[Fact]
		public void CheckBoxWrapsLongTextToTheOfferedWidthInWrapTextMode()
		{
			using (var form = new Form())
			{
				var text = "A long check box label that cannot stand on one line of one hundred pixels";
				var standard = new Elnerex.UI.Controls.CheckBox { Text = text };
				var wrapping = new Elnerex.UI.Controls.CheckBox { AutoSizeMode = Elnerex.UI.Controls.CheckBox.ButtonAutoSizeMode.WrapText };
				form.Controls.Add(standard);
				form.Controls.Add(wrapping);
				form.Show();
				wrapping.Text = text;

				// Both boxes are measured against a 100-pixel width. The standard one stays on one
				// line, wider than 100, while the wrapping one stays within 104 and grows taller.
				Size single = standard.GetPreferredSize(new Size(100, 0));
				Size wrapped = wrapping.GetPreferredSize(new Size(100, 0));
				Assert.True(single.Width > 100);
				Assert.True(wrapped.Width <= 100 + 4, $"{wrapped}");
				Assert.True(wrapped.Height > single.Height, $"{wrapped} vs {single}");
			}
		}

		[Fact]
		public void ListViewKeepsTheLastKeyUntilTheLabelEditEnds()
		{
			using (var form = new Form())
			{
				var list = new EditableListView { View = View.Details, LabelEdit = true };
				list.Items.Add("Topic");
				form.Controls.Add(list);
				form.Show();

				// 0x0100 is the Win32 key-down message; passing it through PreProcessMessage lets
				// the list record Escape.
				var keyDown = Message.Create(list.Handle, 0x0100, new IntPtr((int)Keys.Escape), IntPtr.Zero);
				list.PreProcessMessage(ref keyDown);
				Assert.Equal(Keys.Escape, list.LastKeyPressed);
				// Ending the label edit resets LastKeyPressed to None.
				list.EndLabelEdit();
				Assert.Equal(Keys.None, list.LastKeyPressed);
			}
		}

		[Fact]
		public void ListViewMeasuresAColumnWithTheItemFontWhenItStylesItsSubItems()
		{
			using (var form = new Form())
			using (var bigFont = new Font(FontFamily.GenericSansSerif, 30))
			{
				var list = new ListView { View = View.Details };
				var name = list.Columns.Add("Name");
				var value = list.Columns.Add("Value");
				var item = list.Items.Add("a");
				item.SubItems.Add("Some value").Font = bigFont;
				form.Controls.Add(list);
				form.Show();

				// With UseItemStyleForSubItems on, the sub-item's 30-point font is ignored and the
				// width equals that of the plain text. With it off, the big font makes the column
				// wider. A column that is not in the list measures 0.
				item.UseItemStyleForSubItems = true;
				int withItemFont = list.GetPreferableColumnContentWidth(value);
				item.UseItemStyleForSubItems = false;
				int withOwnFont = list.GetPreferableColumnContentWidth(value);

				Assert.Equal(list.GetPreferableColumnWidth("Some value"), withItemFont);
				Assert.True(withOwnFont > withItemFont);
				Assert.Equal(0, list.GetPreferableColumnContentWidth(new ColumnHeader()));
			}
		}

		[Fact]
		public void MessageBoxShowsLocalizedButtonsAndReturnsTheOnePressed()
		{
			string[] labels = null;
			OnNextForm(form =>
			{
				// Collects whichever of the three labels exist as buttons; all three must be
				// found.
				labels = new[] { "&Yes", "&No", "&Cancel" }.Where(t => FindButton(form, t) != null).ToArray();
				FindButton(form, "&No").PerformClick();
			});
			Assert.Equal(DialogResult.No, MessageBox.Show(null, "Remove the site connection?", "Connector", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning));
			Assert.Equal(3, labels.Length);

			// Yes/No has no close box; Escape (the cancel button) gives Cancel.
			bool? yesNoHasCloseBox = null;
			OnNextForm(form =>
			{
				// ControlBox false means the Yes/No box shows no close button.
				yesNoHasCloseBox = form.ControlBox;
				FindButton(form, "&Yes").PerformClick();
			});
			Assert.Equal(DialogResult.Yes, MessageBox.Show("Question", null, MessageBoxButtons.YesNo, MessageBoxIcon.Question));
			Assert.False(yesNoHasCloseBox);
			// Presses whatever button the box set as its CancelButton, which must give Cancel for
			// OK/Cancel.
			OnNextForm(form => ((Button)form.CancelButton).PerformClick());
			Assert.Equal(DialogResult.Cancel, MessageBox.Show("Info", "Title", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk));
		}
	}
}
