using System;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Elnerex.UI.Controls
{
	/// <summary>
	/// A Windows Forms combo box whose items can be filled late (when the user enters it or opens
	/// the list), with a cue banner and a balloon tooltip for errors.
	/// </summary>
	public class ComboBox : System.Windows.Forms.ComboBox
	{
		/// <summary>
		/// Items waiting to be put into the list; Populated tells that they were.
		/// </summary>
		public class Postpone
		{
			public IEnumerable Items { get; set; }

			public bool Populated { get; internal set; }
		}

		private string m_cueBanner;
		private ToolTip m_balloon;

		[DefaultValue(null)]
		public Postpone PostponedItems { get; set; }

		/// <summary>
		/// Grey text shown while the box is empty.
		/// </summary>
		[DefaultValue(null)]
		public string CueBanner
		{
			get { return m_cueBanner; }
			set
			{
				m_cueBanner = value;
				UpdateCueBanner();
			}
		}

		public void ShowBallonTooltip(string title, string text)
		{
			if (m_balloon == null)
			{
				m_balloon = new ToolTip { IsBalloon = true };
			}
			m_balloon.ToolTipTitle = title ?? string.Empty;
			m_balloon.Show(text, this, Width / 2, Height / 2, 5000);
		}

		protected override void OnHandleCreated(EventArgs e)
		{
			base.OnHandleCreated(e);
			UpdateCueBanner();
		}

		protected override void OnEnter(EventArgs e)
		{
			PopulatePostponedItems();
			base.OnEnter(e);
		}

		protected override void OnDropDown(EventArgs e)
		{
			PopulatePostponedItems();
			base.OnDropDown(e);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				m_balloon?.Dispose();
			}
			base.Dispose(disposing);
		}

		private void PopulatePostponedItems()
		{
			Postpone postponed = PostponedItems;
			if (postponed == null || postponed.Populated)
				return;

			if (postponed.Items != null)
			{
				Items.AddRange(postponed.Items.Cast<object>().ToArray());
			}
			postponed.Populated = true;
		}

		private void UpdateCueBanner()
		{
			if (!IsHandleCreated)
				return;

			IntPtr text = Marshal.StringToHGlobalUni(m_cueBanner ?? string.Empty);
			try
			{
				WinApi.SendMessage(Handle, WinApi.CB_SETCUEBANNER, IntPtr.Zero, text);
			}
			finally
			{
				Marshal.FreeHGlobal(text);
			}
		}
	}
}
