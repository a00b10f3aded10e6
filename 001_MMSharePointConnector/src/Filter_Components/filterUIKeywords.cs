using System;
using System.Collections.Generic;
using System.Windows.Forms;

using O365Comm.Connectors;
using MMSharepointConnector = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Filter_Components
{
	public partial class filterUIKeywords : filterUIBase
	{
		/// <summary>
		/// Used to signal a single change has happened to the list of keywords.
		/// Since this class is meant to be application agnostic, there's nothing we can check for.
		/// </summary>
		/// <param name="Sender"></param>
		/// <param name="newKeyword"></param>
		public delegate void KeywordAddedHandler(object Sender, string newKeyword);
		public event KeywordAddedHandler KeywordAdded;

		/// <summary>
		/// Used to signal a single change has happened to the list of keywords.
		/// Since this class is meant to be application agnostic, there's nothing we can check for.
		/// </summary>
		/// <param name="Sender"></param>
		/// <param name="removedKeyword"></param>
		public delegate void KeywordRemovedHandler(object Sender, string removedKeyword);
		public event KeywordRemovedHandler KeywordRemoved;

		/// <summary>
		/// When true, each keyword goes into the query prefixed with a minus sign.
		/// </summary>
		private bool _excludeKeywords;

		#region Properties

		public bool ExcludeKeywords
		{
			get { return _excludeKeywords; }
			set { _excludeKeywords = value; }
		}

		#endregion

		#region Properties for Compatibitlity
		/// <summary>
		/// Setting the prompt resizes the text box, because the box starts just after the label.
		/// </summary>
		public string Prompt
		{
			get { return lblPrompt.Text; }
			set
			{
				lblPrompt.Text = value;
				resizeKeywordTextField();
			}
		}
		#endregion

		public filterUIKeywords() : base()
		{
			InitializeComponent();
			loadResources();
		}

		#region Overrides
		/// <summary>
		/// Text typed but not yet added still counts as a filter.
		/// </summary>
		protected override bool hasFilter()
		{
			// we have a filter if:
			//  there are any keywords spec'ed 
			if (!Utils.IsBlank(txtNewKeyword.Text.Trim()))
			{
				return true;
			}
			return lstViewKeywords.Items.Count > 0;
		}

		protected override void addPredicates(Query spQuery)
		{
			string keyWord;

			// see if they forgot to hit "add" - this will cause no validation to occur :-(
			if (!Utils.IsBlank(txtNewKeyword.Text))
			{ addKeywordToListView(txtNewKeyword.Text, true); }

			// Text still in the box is added silently first so that it reaches the query. The box
			// is cleared afterwards.
			foreach (ListViewItem item in lstViewKeywords.Items)
			{
				keyWord = item.Text;
				addKeyWordToQuery(keyWord, spQuery, this._excludeKeywords);
			}
			txtNewKeyword.Text = "";
		}
		protected override bool loadKeywords(Query spQuery)
		{
			char[] seps = { '\"' };
			string keyWordSelection = SPUtils.GetKeywordSet(spQuery.Keywords, this._excludeKeywords);

			// The test uses the raw Keywords string, not the set returned above. Splitting on
			// quotes with blanks skipped turns "a" "b c" into a and b c.
			if (spQuery.Keywords.Trim().Length > 0)
			{
				foreach (string keywordValue in keyWordSelection.Split(seps))
				{
					if (!Utils.IsBlank(keywordValue.Trim()))
					{
						addKeywordToListView(keywordValue, true);
					}
				}
			}
			return true;
		}

		protected override void clearFilterUI()
		{
			lstViewKeywords.Items.Clear();
		}
		#endregion Overrides

		/// <summary>
		/// With the designer sizes (width 346, label 130): available 281, left 134, box width 281 -
		/// 133 = 148.
		/// </summary>
		private void resizeKeywordTextField()
		{
			// we need to factor in the width of the prompt and its offset from the total width
			// to leave room for the "Add" key on the right (and room in between
			int availableWidth = this.Width - 65;

			// move the text field right to compensate for possible prompt size change
			txtNewKeyword.Left = lblPrompt.Width + 4;
			txtNewKeyword.Width = availableWidth - (lblPrompt.Width + 3);
		}

		private void loadResources()
		{
			btnAddKeyword.Text = MMSharepointConnector.Filter_Keyword_Add;
		}

		private void removeSelectedKeywords()
		{
			foreach (ListViewItem item in lstViewKeywords.Items)
			{
				if (item.Selected)
				{
					item.Remove();

					// signal keyword removed event
					fireKeywordRemoved(item.Text);
				}
			}
		}

		#region Event Handlers

		private void lstViewKeywords_KeyUp(object sender, KeyEventArgs e)
		{
			// This doesn't work - e.KeyCode reports "Back" when backspace is pressed :-(
			if (e.KeyCode == Keys.Delete)
			{
				removeSelectedKeywords();
			}
		}

		private void btnAddKeyword_Click(object sender, EventArgs e)
		{
			if (addKeywordToListView(txtNewKeyword.Text.Trim(), false))
			{
				txtNewKeyword.Text = "";
			}
		}
		#endregion
		/// <summary>
		/// ListView key lookup ignores case, so Budget and budget count as duplicates.
		/// </summary>
		private bool hasKeywordBeenAdded(string value)
		{
			return lstViewKeywords.Items.ContainsKey(value);
		}

		/// <summary>
		/// Returns false for an invalid keyword, a duplicate, or an exception. KeywordAdded fires
		/// only on an actual add.
		/// </summary>
		private bool addKeywordToListView(string keywordValue, bool silent)
		{
			bool rv = true;

			try
			{
				// all we check for is length that's the same as the Microsoft version
				// but does not allow an empty string (keywords contained whitespace)

				if (SPUtils.IsValidKeyword(keywordValue, silent) && !hasKeywordBeenAdded(keywordValue))
				{
					// The item's key is set to the keyword text so hasKeywordBeenAdded can find
					// it.
					lstViewKeywords.Items.Add(keywordValue, keywordValue, 0);
					fireKeywordAdded(keywordValue);
				}
				else
				{
					rv = false;
				}
			}
			catch (Exception anyException)
			{
				Logging.LogException(anyException, "Unable to add keyword - " + keywordValue);
				rv = false;
			}
			return rv;
		}
		/// <summary>
		/// The leading space separates keywords already in the query. For example, tax with exclude
		/// set appends " -tax".
		/// </summary>
		private void addKeyWordToQuery(string keyWord, Query spQuery, bool excludeKeywords)
		{
			string excludeChar = " ";

			if (excludeKeywords)
			{
				excludeChar = " -";
			}
			else
			{
				excludeChar = " ";
			}

			if (keyWord.Trim().IndexOf(' ') >= 0)
			{
				keyWord = "\"" + keyWord.Trim() + "\"";
			}

			spQuery.AddKeywords(excludeChar + keyWord);
		}

		private void filterUIKeywords_Resize(object sender, EventArgs e)
		{
			resizeKeywordTextField();
		}

		private void fireKeywordAdded(string newKeyword)
		{
			if (KeywordAdded != null)
			{
				KeywordAdded(this, newKeyword);
			}
		}
		private void fireKeywordRemoved(string removedKeyword)
		{
			if (KeywordRemoved != null)
			{
				KeywordRemoved(this, removedKeyword);
			}
		}
	}
}
