using System;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Elnerex.MindManager;

using MMSP = MMSharePointConnector.Properties ;

using mmAddInEx = Elnerex.MindManager.Interop ;

using Win = System.Windows ;
using Owc = O365Comm.Utilities.General;
using MMSharePointConnector.UI_Components;

namespace MMSharePointConnector
{
	/// <summary>
	/// Some common utility methods
	/// </summary>
	public class Utils
	{
        /// <summary>
        /// The numeric order of these values matters because option lists are populated by enum
        /// value, so new members must go at the end.
        /// </summary>
        public enum KeyWordDelimiter { Unknown, None, KeywordsInQuotes, Comma, Whitespace } ;  // The order of this enum is important because it's used in populating the options based on its enum value
        public static readonly DayOfWeek FirstDayOfWeek = DayOfWeek.Sunday;
        public static readonly DayOfWeek LastDayOfWeek = System.DayOfWeek.Saturday;
        public static readonly int DefaultSummaryIndent = 5;
        public static readonly int MaxFilterTextFieldLength = 512 ;
        public static readonly int MaxFilterKeywordFieldLength = 512 ;

        public static System.Drawing.Font DefaultDialogFont = null;

        public static System.Windows.Forms.IWin32Window ParentWindow = null;

        public const string SPConnectorRegistryName = @"Elnerex.MmSharePointConnector";
		public const string DescrPlainTextSuffix = @"PlainText";

        private static readonly HashSet<Char> ValidTopicControlSymbols = new HashSet<Char>() { '\t', '\n', '\r'};
        //
        // Some invalid control symbols causes topic corruption in MindManager8.
        // MindManager for Windows 8 prohibited this symbols as well.
        //
        private static readonly HashSet<Char> InvalidTopicSymbolsToReplace = new HashSet<Char>() { '\x000B' };

        #region "Public Methods"

        public static string GetDelimiterString(KeyWordDelimiter delimiter)
        {
            // Unknown and any unlisted value fall through to a single space, so callers always get
            // a usable split character.
            string retVar = " "; // defualt to whitespace

            switch (delimiter)
            {
                case KeyWordDelimiter.Comma:
                    retVar = "," ;
                    break;
                case KeyWordDelimiter.None:
                case KeyWordDelimiter.Whitespace:
                case KeyWordDelimiter.KeywordsInQuotes:
                    retVar = " " ;
                    break;
            }

            return retVar;
        }

		/// <summary>
		/// Parse the input string into a list of strings based upon a given delimiter
		/// </summary>
		/// <param name="keywordList">the input string</param>
		/// <param name="delim">the delimiter by which to parse the string</param>
		/// <returns>A list of strings that make up the input string.</returns>
		public static List<string> ParseKeywordList(string keywordList, string delim)
		{
			List<string> parsedList = new List<string>();
			// Every character of delim is a separator, so a delimiter of ", " splits on both comma
			// and space.
			string[] splitVarList = keywordList.Split(delim.ToCharArray());
			foreach (string val in splitVarList)
			{
				string v = val.Trim();
				// Entries that are empty after trimming are dropped, so "a,,b" yields two keywords
				// and an empty input yields an empty list.
				if(!IsBlank(v))
				{
					parsedList.Add(v);
				}
			}

			return parsedList;
		}

        /// <summary>
        /// Parse the input string into a list of strings based odd/even values of the double quotes.
        /// </summary>
        /// <param name="keywordList">the input string</param>
        /// <returns>A list of strings that make up the input string.</returns>
        public static List<string> ParseKeywordListInQuotes(string keywordList)
        {
            List<string> parsedList = new List<string>();
            // After splitting on the quote character, odd indexes lie inside quotes and even ones
            // outside; for example 'x "a b" y' gives ["x ", "a b", " y"], so "a b" stays one
            // keyword.
            string[] quotedText = keywordList.Split(@"""".ToCharArray()); // split on double quotes
            for (int i = 0; i < quotedText.Length; i++)
            {
                // Quoted text is trimmed as well, so leading and trailing spaces inside quotes are
                // lost.
                string splitString = quotedText[i].Trim();
                if (!IsBlank(splitString)) // not blank let's work with it
                {
                    if (IsOdd(i)) // odd #'s are keywords in quotes
                    {
                        parsedList.Add(splitString);
                    }
                    else // evens are just space delimited words
                    {
                        // Unlike the quoted branch, these words are not filtered for blanks, so
                        // runs of spaces inside an unquoted segment add empty entries.
                        string[] keywords = splitString.Split(" ".ToCharArray());
                        foreach (string val in keywords)
                        {
                            parsedList.Add(val);
                        }
                    }
                }
            }

            return parsedList;
        }

		/// <summary>
		/// Loop through the items of a ListView and return the last one that is selected or null if none of them are selected.
		/// </summary>
		/// <param name="listView"></param>
		/// <returns> ListViewItem that is selected.  Null if there are none selected.  </returns>
		public static ListViewItem GetSelectedListViewItem(ListView listView)
		{
			ListViewItem retVal = null;
			if(listView != null && listView.Items.Count > 0)
			{
				// The whole list is scanned with no early exit, so with several items selected the
				// last one in list order wins.
				foreach(ListViewItem item in listView.Items)
				{
					if(item.Selected)
					{
						retVal = item;
					}
				}
			}

			return retVal ;

		}
		
		/// <summary>
		/// Convert a string to a bool
		/// </summary>
		/// <param name="strVal">The string on which to make the conversion</param>
		/// <returns></returns>
		public static bool ConvertStrToBool(string strVal)
		{
			bool boolVal = false;
			// Comparison is case-insensitive and ignores surrounding whitespace; anything other
			// than TRUE, YES or 1 gives false, and a null argument throws.
			string tmpVal = strVal.ToUpper().Trim() ;
			if(tmpVal == "TRUE" || tmpVal == "YES" ||  tmpVal == "1")
			{
				boolVal = true;
			}
			else
			{
				boolVal = false;
			} 

			return boolVal;
		}

        #region ConvertToMMDisplay ... methods

        /// <summary>
        /// Maps a system value for display negative numbers to the MindManager Enum
        /// </summary>
        /// <param name="representationCode"></param>
        /// <returns></returns>
        public static mmAddInEx.MmNegativeCurrencyRepresentation ConvertSystemToMMNegativeCurrencyRepresentation(int representationCode)
        {
            // Codes outside 0 to 15 keep this default.
            mmAddInEx.MmNegativeCurrencyRepresentation mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSignNumber;
            switch (representationCode)
            {
                case 0: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisSymbolNumber; break; //format ($1.1000)
                case 1: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolNumber; break; //format -$1.1000
                case 2: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSignNumber; break; //format $-1.1000
                case 3: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolNumberSign; break; //format $1.1000-
                case 4: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisNumberSymbol; break; //format (1.1000$)
                case 5: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSymbol; break; //format -1.1000$
                case 6: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSignSymbol; break; //format 1.1000-$
                case 7: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSymbolSign; break; //format 1.1000$-
                case 8: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSpaceSymbol; break; //format -1.1000 $
                case 9: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolSpaceNumber; break; //format -$ 1.1000
                case 10: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSpaceSymbolSign; break; //format 1.1000 $-
                case 11: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSpaceNumberSign; break; //format $ 1.1000-
                case 12: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencySymbolSpaceSignNumber; break; //format $ -1.1000
                case 13: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyNumberSignSpaceSymbol; break; //format 1.1000- $
                case 14: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisSymbolSpaceNumber; break; //format ($ 1.1000)
                case 15: mmNegativeCurrencyRep = mmAddInEx.MmNegativeCurrencyRepresentation.mmNegativeCurrencyParenthesisNumberSpaceSymbol; break; //format (1.1000 $)
            }

            return mmNegativeCurrencyRep;
        }

        /// <summary>
        /// Maps a system value for display positive numbers to the MindManager Enum
        /// </summary>
        /// <param name="representationCode"></param>
        /// <returns></returns>
        public static mmAddInEx.MmPositiveCurrencyRepresentation ConvertSystemToMMPositiveCurrencyRepresentation(int representationCode)
        {
            // Codes outside 0 to 3 keep this default of symbol then number.
            mmAddInEx.MmPositiveCurrencyRepresentation mmNegativeCurrencyRep = mmAddInEx.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
            switch (representationCode)
            {
                case 0: mmNegativeCurrencyRep = mmAddInEx.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber; break; //format $1.1000
                case 1: mmNegativeCurrencyRep = mmAddInEx.MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol; break; //format 1.1000$
                case 2: mmNegativeCurrencyRep = mmAddInEx.MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber; break; //format $ 1.1000
                case 3: mmNegativeCurrencyRep = mmAddInEx.MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol; break; //format 1.1000 $
            }

            return mmNegativeCurrencyRep;
        }

        #endregion


        /// <summary>
		/// Determine whether the input "object" is Null
		/// </summary>
		/// <param name="o">the input object.</param>
		/// <returns>Returns true if the input "object" is Null.</returns>
		public static bool IsBlank(object o)
		{
			// Only strings can count as blank; null and every non-string object give false.
			if(o is string)
			{
				return IsBlank((string)o);
			}

			return false;
		}
		
		/// <summary>
		/// Determine whether the input string is Null;
		/// </summary>
		/// <param name="s">The input string</param>
		/// <returns>Returns true if the input string is Null</returns>
		public static bool IsBlank(string s)
		{
			// Whitespace-only strings are not blank here.
			return  String.IsNullOrEmpty(s);
		}

		/// <summary>
		/// Strip the input string of all non-numeric characters
		/// </summary>
		/// <param name="s">The input string/param>
		/// <returns>The string, stripped of all non-numeric characters.</returns>
		public static string StripNonNumeric(string s)
		{
			string strOut = string.Empty;
			// Each match is a single digit, so "a1b2" gives "12".
			string strReg = @"([0-9])";

			MatchCollection matches = Regex.Matches(s, strReg);
			foreach(Match m in matches)
			{
				strOut += m.ToString();
			}

			return strOut.Trim();
		}

		/// <summary>
		/// Gets the name of the app from the resources
		/// </summary>
		/// <returns>Returns the name of the app from the resources</returns>
		public static string GetAppName()
		{
			return MMSP.Resources.AddInName;
		}


		/// <summary>
		/// Set the form window's Icon property
		/// </summary>
		/// <param name="aSPAIForm">The SPAI form to apply the icon</param>
		/// <param name="isQuery">Whether or not this form is part of a query</param>
		public static void SetSPAIFormIcon(System.Windows.Forms.Form aSPAIForm, bool isQuery)
		{
			try
			{
				aSPAIForm.Icon = new Icon(MMUtils.GetFormIconPath(isQuery));
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, @"Unable to set wizard form icon");
			}
		}

		/// <summary>
		/// Gets the enum value of a Folder e.g. MyDocument, LocalApplicationData from the display text
		/// </summary>
		/// <param name="specialFolder">The API display name</param>
		/// <returns>Returns the enum value of a Folder e.g. MyDocument, LocalApplicationData</returns>
		public static System.Environment.SpecialFolder GetSpecialFolderFromDisplayName(string specialFolder)
		{
			try
			{
				System.Type spFolderType = typeof(System.Environment.SpecialFolder);
				// Parsing is case-insensitive; any name that fails to parse, including null, falls
				// back to ApplicationData.
				return (System.Environment.SpecialFolder) System.Enum.Parse(spFolderType, specialFolder, true);
			}
			catch (Exception)
			{
				return System.Environment.SpecialFolder.ApplicationData;
			}
		}

		/// <summary>
		/// Convert an icon object to an image
		/// </summary>
		/// <param name="icon">the icon</param>
		/// <returns>Returns the icon as an image object</returns>
		public static Image IconToImage(Icon icon)
		{
			Image image;
			using (Bitmap bitmap = icon.ToBitmap())
			{
				IntPtr hBitmap = bitmap.GetHbitmap();
				try
				{
					image = Image.FromHbitmap(hBitmap);
				}
				finally
				{
					DeleteObject(hBitmap);
				}
			}
			return image;
		}

		[DllImport("gdi32.dll")]
		private static extern bool DeleteObject(IntPtr hObject);

		/// <summary>
		/// Set the input date value to the min value of a date which is consider null
		/// </summary>
		/// <param name="dtVal"></param>
		public static void SetDateToNull(ref DateTime dtVal)
		{
			dtVal = DateTime.MinValue;
		}

		/// <summary>
		/// Will determine whether the input value is the min value for a date which is deemed null
		/// </summary>
		/// <param name="dtVal">Input DateTime</param>
		/// <returns>Returns true if the input date value is Null</returns>
		public static bool IsDateNull(DateTime dtVal)
		{
			return (dtVal == DateTime.MinValue);
		}

		/// <summary>
		/// Takes the input string and determines whether it has characters with opening and closing HTML style tags e.g &lt;x&gt; &lt;/&gt;
		/// </summary>
		/// <param name="value">the input string</param>
		/// <returns>Returns true if the input string has characters with opening and closing HTML style tags</returns>
		public static bool ContainTags(string description)
		{
			bool containsTags = false;
			// The closing tag has to repeat the opening tag name through the \1 back-reference, so
			// "<b>x</b>" matches but "<b>x</i>" and a lone "<br>" do not.
			string strReg = @"<\s*([^ >]+)[^>]*>.*?<\s*/\s*\1\s*>" ;

			try
			{
				// A null description throws here; the exception is logged and false is returned.
				if(description.Trim().Length > 0)
				{
					Regex reg = new Regex(strReg);

					containsTags = reg.IsMatch(description);
				}
			}
			catch(Exception ex)
			{
				Logging.LogException(ex, @"Error checking whether the string has tags");
			}

			return containsTags;

		}

		/// <summary>
		/// Attempts to replaces angle brackets with ASCII equivalent &lt; and &gt;
		/// </summary>
		/// <param name="value">the input string</param>
		/// <returns>Returns the input string replacing angle brackets with ASCII equivalent &lt; and &gt;</returns>
		public static string EscapeAngleBrackets(string value)
		{
			try
			{
				// Only angle brackets are replaced, so an existing "&" is left as it is.
				value = value.Replace("<", "&lt;");
				value = value.Replace(">", "&gt;");
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, @"Error escaping angle brackets.");
			}

			return value;
		}

		/// <summary>
		/// Determines whether the string contains RTF.
		/// </summary>
		/// <param name="value">The input string</param>
		/// <returns>Returns true if the string contains RTF.</returns>
		public static bool ContainsRTF(string value)
		{
			// Strings of two characters or fewer are never reported as containing markup.
			if (value.Length > 2)
			{
				// One outer div wrapper is stripped before the test, so "<div>plain</div>" counts
				// as plain text while any other closing tag inside counts as markup.
				if (value.StartsWith(@"<div>"))
				{
					value = value.Substring(5);
				}
				if (value.EndsWith(@"</div>"))
				{
					value = value.Substring(0, value.Length - 6);
				}

				return (value.Contains(@"</"));
			}

			return false;
		}

		/// <summary>
		/// Take in the dictionary and remove the key, value pair if it exists.
		/// </summary>
		/// <param name="spTopics">the dictionary</param>
		/// <param name="key">the key to remove</param>
		public static void RemoveTableItem(Hashtable spTopics, string key)
		{
			// check whether you have already downloaded the item just in case you are retrying an operation
			if (spTopics != null && spTopics.ContainsKey(key))
			{
				spTopics.Remove(key);
			}
		}

		/// <summary>
		/// Determine whether the number is odd
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public static bool IsOdd(int value)
		{
			return value % 2 != 0;
		}

		/// <summary>
		/// Strip out ampersands used as accellerators in menu items.  Double ampersands will resolve to a singular ampersand.
		/// </summary>
		/// <param name="input">The menu item string with ampersands</param>
		/// <returns>The string minus the single ampersands</returns>
		public static string StripAmpersands(string input)
		{
			// A single ampersand is dropped and a double one becomes a literal ampersand, so "Save
			// && &Exit" becomes "Save & Exit"; a trailing lone ampersand is dropped.
			StringBuilder strippedString = new StringBuilder(input.Length);
			for (int i = 0; i < input.Length; i++)
			{
				if (input[i] != '&')
				{
					strippedString.Append(input[i]);
				}
				else
				{
					if (i < (input.Length - 1) && (input[i + 1] == '&'))
					{
						strippedString.Append('&');
						i++;
					}
				}
			}
			return strippedString.ToString();
		}

		/// <summary>
		/// Removes the ReadOnly attribute from a file.  Useful after copying templates so the user can modify them between uses.
		/// </summary>
		/// <param name="path">The path to the file to remove the attributes</param>
		public static void RemoveReadOnly(string path)
		{
			FileAttributes attributes = System.IO.File.GetAttributes(path);

			if ((attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
			{
				// Only the ReadOnly flag is cleared; all other attributes are written back
				// unchanged.
				attributes = removeAttribute(attributes, FileAttributes.ReadOnly);
				System.IO.File.SetAttributes(path, attributes);
			}
		}

		/// <summary>
		/// Attempt to copy a file and place it into the desired location.
		/// </summary>
		/// <param name="fromPath"></param>
		/// <param name="toPath"></param>
		public static void CopyFile(string fromPath, string toPath)
		{
			try
			{
				// File.Copy does not overwrite, so an existing target makes the copy fail, and the
				// failure is only logged.
				System.IO.File.Copy(fromPath, toPath);
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, @"Unable to copy file.  From: '" + fromPath + @"'.  To: '" + toPath + @"'.");
			}
		}

		/// <summary>
		/// Put the input into quotation marks.
		/// </summary>
		/// <param name="input">the string to add quotations</param>
		/// <returns></returns>
		public static string PutInQuotes(string input)
		{
			return @"""" + input + @"""" ;
		}

		/// <summary>
		/// Trim leading and trailing double quotation marks from the input string.
		/// </summary>
		/// <param name="value">the string with possible double quotes</param>
		/// <returns>A string with no leading or trailing quotation marks.</returns>
		public static string StripWrappingQuotes(String value)
		{
			value = value.Trim() ; // remove leading and trailing whitespace
			// TrimStart and TrimEnd strip every repeated quote, so '""a""' becomes 'a'; inner
			// quotes are kept.
			if (value.StartsWith(@""""))
			{
				value = value.TrimStart(@"""".ToCharArray()) ; // remove leading quotes
			}
			if (value.EndsWith(@""""))
			{
				value = value.TrimEnd(@"""".ToCharArray()) ; // remove trailing quotes
			}
			return value;
		}

		/// <summary>
		/// Show the Advanced options dialog box
		/// </summary>
		public static void ShowAdvancedOptions()
		{
            UI_Components.frmNonPublicSettings settings = new UI_Components.frmNonPublicSettings();
			settings.ShowDialog(ParentWindow);
		}

		public static void DebugWriteLine(string message)
		{
			try
			{
				string debugHookText = "ADDTOSEND";
				if(!IsBlank(debugHookText))
				{
					if(message.StartsWith(debugHookText))
					{
					}
				}
			}
			catch {}
		}

		#endregion // public methods

		#region "private methods"

		/// <summary>
		/// Attempt to remove the read-only attribute from a 
		/// </summary>
		/// <param name="attributes">The attributes of the given file</param>
		/// <param name="attributesToRemove">the attributes to remove</param>
		/// <returns></returns>
		private static FileAttributes removeAttribute(FileAttributes attributes, FileAttributes attributesToRemove)
		{
			// Clears only the bits in attributesToRemove and leaves the rest set.
			return attributes & ~attributesToRemove;
		}

		#endregion // private methods

		#region "List View utility functions"

		/// <summary>
		/// Take in a ListView object and a particular key, find the ListView item that correlates to the input key, and then check it.
		/// </summary>
		/// <param name="aListView">the ListView object</param>
		/// <param name="itemKey">The key for the ListView object</param>
		/// <returns>Returns true if an item was checked.  Else, returns false.</returns>
		public static bool CheckListViewItem(ListView aListView, string itemKey)
		{
			bool retVal = false;
			// Indexing an empty ListView item collection throws, so the count is checked first; a
			// key that isn't found gives null, which the overload below turns into false.
			if (aListView.Items.Count > 0)
			{	// This is necessary.  If the user tries to do a non-full sync, and the list is empty, the result is an ArgumentOutOfRangeException.  
				// This occurs when the "this[]" operator is used.
				retVal = CheckListViewItem(aListView.Items[itemKey]);
			}
			return retVal;
		}

		/// <summary>
		/// Take in a ListView object and a particular key, find the ListView item that correlates to the input key, and then check it.
		/// </summary>
		/// <param name="aListView">the ListView object</param>
		/// <param name="itemIndex">The index in the ListView item collection to find the ListViewItem.</param>
		/// <returns>Returns true if an item was checked.  Else, returns false.</returns>
		public static bool CheckListViewItem(ListView aListView, int itemIndex)
		{
			bool retVal = false;
			if (aListView.Items.Count > 0)
			{	// This is necessary.  If the user tries to do a non-full sync, and the list is empty, the result is an ArgumentOutOfRangeException.  
				// This occurs when the "this[]" operator is used.
				retVal = CheckListViewItem(aListView.Items[itemIndex]);
			}
			return retVal;
		}

		/// <summary>
		/// Take in a ListViewItem object and check it.
		/// </summary>
		/// <param name="aListViewItem">The ListViewItem object</param>
		/// <returns></returns>
		public static bool CheckListViewItem(ListViewItem aListViewItem)
		{
			bool retVal = false;
			if (aListViewItem != null)
			{
				aListViewItem.Checked = true;
				retVal = true;
			}
			return retVal;
		}

		/// <summary>
		/// Takes in a FlowLayoutPanel and resizes the child controls, giving appropriate padding
		/// </summary>
		/// <param name="flowPanel">The FlowLayoutPanel object</param>
		public static void ResizeFlowChildren(FlowLayoutPanel flowPanel)
		{
			int rightPad = 5;
			// Assumes the panel has at least one child; only the last child is stretched to fill
			// the remaining width, leaving 5 pixels of padding on the right.
			Control lastControl = flowPanel.Controls[ flowPanel.Controls.Count - 1 ];
			lastControl.Width = flowPanel.Width - rightPad - lastControl.Left;

		}

		#endregion // list view util funcs

		/// <summary>
		/// Get the first day of the week e.g. Sunday
		/// </summary>
		/// <param name="referenceDate">The reference date for the function</param>
		/// <returns>A DateTime object reference to the first day of the WEEK.</returns>
		public static DateTime GetFirstDayOfWeekDate(DateTime referenceDate)
		{	// Taking in a reference date, find the first day of the Week :
			// If the FirstDayOfWeek is Sunday and Monday for example is the 1st, then Sunday is 1 - 2 and the result should be Sunday the 30th
			// Thus, Sunday's enum value i.e. 0, minus Monday's enum value or 1 equals 1 - 2 = -1.  This is added to Monday to equal the first day of week i.e. Sunday
			double offsetNum = FirstDayOfWeek - referenceDate.DayOfWeek;
			return referenceDate.AddDays(offsetNum);
		}

		/// <summary>
		/// Get the last day of the week e.g. Saturday
		/// </summary>
		/// <param name="referenceDate">The reference date for the function</param>
		/// <returns>A DateTime object reference to the last day of the WEEK.</returns>
		public static DateTime GetLastDayOfWeekDate(DateTime referenceDate)
		{	// Taking in a reference date, find the last day of the Week :
			// If the FirstDayOfWeek is Sunday and Monday for example is the 1st, then Saturday is 0 - 1 and the result should be Saturday.
			// Thus, Saturday's enum value i.e. 6, minus Monday's enum value or 1 equals 1 - 2 = 5.  This is added to Monday to equal the last day of week i.e. Saturday
			double offsetNum = LastDayOfWeek - referenceDate.DayOfWeek;
			return referenceDate.AddDays(offsetNum);
		}

		/// <summary>
		/// Get the first day of the month from the reference date
		/// </summary>
		/// <param name="referenceDate">The reference date from which to find the first day of the month</param>
		/// <returns>A DateTime object with the first day of the month.</returns>
		public static DateTime GetFirstDayOfMonth(DateTime referenceDate)
		{
			// The time of day is dropped, so the result is midnight on the 1st.
			return new DateTime(referenceDate.Year, referenceDate.Month, 1);
		}

		/// <summary>
		/// Get the last day of the month from the reference date
		/// </summary>
		/// <param name="referenceDate">The reference date from which to find the last day of the month</param>
		/// <returns>A DateTime object with the last day of the month.</returns>
		public static DateTime GetLastDayOfMonth(DateTime referenceDate)
		{
			// DaysInMonth handles leap years, so February 2024 gives the 29th.
			int daysInMonth = DateTime.DaysInMonth( referenceDate.Year, referenceDate.Month ) ;
			return new DateTime(referenceDate.Year, referenceDate.Month, daysInMonth);
		}

		/// <summary>
		/// Get the font that is the default used for a Dialog Box
		/// </summary>
		/// <returns>The default font used for a Dialog Box</returns>
		public static Font GetDefaultDialogFont()
		{
			if (DefaultDialogFont == null)
			{
				// Created lazily once and then shared; callers must not dispose it.
				DefaultDialogFont = new Font("MS Shell Dlg", 8.25f);
			}
			return DefaultDialogFont;
		}

		/// <summary>
		/// Normalizes a URL by ensuring it has the trailing slash and escaping chars
		/// </summary>
		/// <param name="url">URL to normalize</param>
		/// <returns>Normalized URL</returns>
		public static string PrepareUrl(string url)
		{
            try
            {
                // Any failure from BuildContainerUri returns an empty string rather than throwing.
                return Owc.BuildContainerUri(url).ToString();
            }
            catch
            {
                return string.Empty;
            }
		}

		/// <summary>
		/// Determines whether a pair of site URLs are equal taking into consideration missing/extra ending slashes and
		/// matching case-insensitive
		/// </summary>
		/// <param name="url1">1st URL to compare</param>
		/// <param name="url2">2nd URL to compare</param>
		/// <returns>Whether the URLs are equal</returns>
		public static bool AreSiteUrlsEqual(string url1, string url2)
		{
            bool ret = false;

            try
            {
                System.Uri uri1 = O365Comm.Utilities.General.BuildContainerUri(url1);
                System.Uri uri2 = O365Comm.Utilities.General.BuildContainerUri(url2);

                ret = AreUrisEqual(uri1, uri2);
            }
            catch
            {
                // When either address cannot be built into a URI, plain case-insensitive text
                // equality is used instead, so trailing slashes then count as a difference.
                ret = System.String.Equals(url1, url2, System.StringComparison.InvariantCultureIgnoreCase);
            }

            return ret;
		}

		/// <summary>
		/// Determines whether two uri are equal taking into considertion different cases
		/// </summary>
		/// <param name="uri1">first uri to compare</param>
		/// <param name="uri2">second uri to compare</param>
		/// <returns>Whether the URIs are equal</returns>
		public static bool AreUrisEqual(System.Uri uri1, System.Uri uri2)
		{
			// Scheme and fragment are left out of the comparison, so http and https forms of the
			// same host and path compare equal; StrongPort includes default ports explicitly.
			return System.Uri.Compare(uri1, uri2, System.UriComponents.Host | System.UriComponents.Path | System.UriComponents.Query | System.UriComponents.StrongPort, System.UriFormat.SafeUnescaped, System.StringComparison.OrdinalIgnoreCase) == 0;			
		}


		#region Browser Opening

		/// <summary>
		/// Redirection of a URI call to the system's registered browser.
		/// </summary>
		/// <param name="anUri">The URI to be sent to that system's browser.</param>
		/// <returns></returns>
		public static bool OpenInExternalBrowser(System.Uri anUri)
		{
			return OpenInExternalBrowser(anUri.AbsoluteUri);
		}

		/// <summary>
		/// Redirection of a URL call to the system's registered browser.
		/// </summary>
		/// <param name="anUrl">The URL to be sent to that system's browser.</param>
		/// <returns></returns>
		public static bool OpenInExternalBrowser(string anUrl)
		{
			bool retVal = true;
			try
			{
				// Process.Start hands the URL to the shell's registered handler; failures are
				// logged and reported as false.
				System.Diagnostics.Process.Start(anUrl);
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, @"Unable to open URL in external browser.  URL = '" + anUrl + @"'.");
				retVal = false;
			}
			return retVal;
		}

		#endregion //Browser Opening


		#region Internal Methods

		/// <summary>
		/// Generates a random GUID
		/// </summary>
		/// <returns></returns>
		internal static string GenerateGuid()
		{
			return Guid.NewGuid().ToString();
		}


		/// <summary>
		/// Generates a unique name by adding a counter value at the end of the given format
		/// </summary>
		/// <param name="format">Name format, "String {0}" for example</param>
		/// <param name="existingNames">Existing names to check for uniqueness</param>
		/// <returns></returns>
		internal static string GenerateUniqueNameWithFormat(string format, IEnumerable<string> existingNames)
		{
			int counter  = 1;
			string name = String.Format(format, counter);
			// Numbering starts at 1 and the match ignores case, so if "Map 1" exists the result is
			// "Map 2".
			while (existingNames != null && existingNames.Any(n => name.Equals(n, StringComparison.OrdinalIgnoreCase)))
			{
				name = String.Format(format, ++counter);
			}
			return name;
		}

		/// <summary>
		/// Generates a unique name by adding a counter value at the end of string with a set format of "{0} ({1})" - string (counter)
		/// </summary>
		/// <param name="srcName">source name to modify until it becomes unique</param>
		/// <param name="existingNames">other existing names to check for uniqueness</param>
		/// <returns></returns>
		internal static string GenerateUniqueNameWithCounter(string srcName, IEnumerable<string> existingNames)
		{
			// The bare name is tried first, then " (2)", " (3)" and so on, so "Doc" with "Doc"
			// taken gives "Doc (2)".
			int counter = 2;
			string name = srcName;
			while (existingNames != null && existingNames.Any(n => name.Equals(n, StringComparison.OrdinalIgnoreCase)))
			{
				name = String.Format("{0} ({1})", srcName, counter++);
			}
			return name;
		}

		/// <summary>
		/// Format the input string with Format arguments.
		/// </summary>
		/// <param name="format"></param>
		/// <param name="arg0"></param>
		/// <returns></returns>
		public static string StringFormat(string format, string arg0)
		{
			return StringFormat(format, arg0, "", "");
		}

		/// <summary>
		/// Format the input string with Format arguments.
		/// </summary>
		/// <param name="format"></param>
		/// <param name="arg0"></param>
		/// <param name="arg1"></param>
		/// <returns></returns>
		public static string StringFormat(string format, string arg0, string arg1)
		{
			return StringFormat(format, arg0, arg1, "");
		}

        /// <summary>
        /// Format the input string with Format arguments.
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        /// <param name="arg2"></param>
        /// <returns></returns>
        public static string StringFormat(string format, string arg0, string arg1, string arg2)
		{
			// Unused placeholders get empty strings, so a format that uses only {0} can still go
			// through the three-argument overload.
			return String.Format(format, arg0, arg1, arg2);
		}


		/// <summary>
		/// Replace characters not allowed in xml format for valid topic text
		/// </summary>
		/// <param name="str">The input string</param>
		internal static string RemoveInvalidTopicTextCharacters(string str)
		{
            if (string.IsNullOrEmpty(str))
            {
                return string.Empty;
            }

            StringBuilder cleanedString = new StringBuilder(str.Length);

            foreach (var ch in str)
            {
                char cleanedChar = '\0';
                // Tab, newline and carriage return are kept; any other control character is
                // dropped unless it is in the replace set.
                if (!char.IsControl(ch) || ValidTopicControlSymbols.Contains(ch))
                {
                    cleanedChar = ch;
                } else
                {
                    // Vertical tab becomes a space rather than disappearing, so the words on
                    // either side stay separated.
                    if (InvalidTopicSymbolsToReplace.Contains(ch))
                    {
                        cleanedChar = ' ';
                    }
                }

                // The null character marks a dropped character, so a literal null in the input is
                // always removed as well.
                if (cleanedChar != '\0')
                {
                    cleanedString.Append(cleanedChar);
                }
            }

			return cleanedString.ToString();
		}

		#endregion
	}

}
