/*
 * Static helpers that connect map topics to SharePoint sites, lists and items through a REST
 * connector layer. Sites are found by walking connector containers, or are taken from a shared
 * cache and created and cached only when missing; item addresses, IDs and list types become
 * display strings and keys. Filter helpers build keyword sets, person entries, columns and the
 * comparisons offered for each general data type. Sync helpers turn topic field values into column
 * values keyed by column, report values SharePoint cannot hold, and raise a shared updateRequired
 * flag so the caller writes the corrected value back to the topic. Notes helpers make
 * root-relative links absolute and swap image tags for downloaded images, and MergeSchemas folds
 * several column schemas into one set.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using Elnerex.RemoteData;
using MMSharePointConnector.Commands;
using MMSharePointConnector.Data;
using MMSharePointConnector.Properties;
using O365Comm.Columns;
using O365Comm.Connectors;
using O365Comm.REST;
using REST = O365Comm.REST;
using Attachments = O365Comm.Columns.Attachments;
using O365Comm.Utilities;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace MMSharePointConnector
{
	public class SPUtils
	{
		#region -- Public Enums ---

		
		/// <summary>
		/// Selects which of an item's addresses GetItemURL returns.
		/// </summary>
		public enum SPItemUriType
		{
			FileUri,
			EditUri,
			ViewUri
		}
		
		
		/// <summary>
		/// Coarse type that GetDataType maps SharePoint field type names onto; GetComparisons picks
		/// the operators to offer from it.
		/// </summary>
		public enum GeneralDataType
		{
			Unknown,
			Text,
			Numeric,
			Calculated,
			Date,
			Boolean
		}
		
		
		public enum SyncOperationState {
			None,
			Starting,
			Finishing,
			Completed,
			Error
		}

		// THIS IS HOW THE METADATA IS DEFINED IN SHAREPOINT.
		public enum SPColumnName {
			/// <summary>
			/// GetBaseColumn turns a member's name into the column's internal name with ToString,
			/// so renaming a member changes which column a filter targets.
			/// </summary>
			Author,
			AssignedTo,
			BaseName,
			Name,
			FileName,
			Category,
			Categories,
			CheckedOut,
			CheckoutUser,
			CheckoutUserId,
			Description,
			Editor,
			ID,
			Status,
			Priority,
			StartDate,
			EndDate,
			EventDate,
			DueDate,
			PercentComplete,
			Modified,
			Created,
			Location,
			DisplayName,
			Title,
			Body,
			Unknown,
			FileType,
			FileExtension,
			ImageCreateDate,
			Keywords,
			FileLeafRef,
			URL
	    }

		public enum DynamicDateRange
		{
			None,
			LastMonth,
			LastWeek,
			BeforeToday,
			OnOrBeforeToday,
			Yesterday,
			Today,
			Tomorrow,
			OnOrAfterToday,
			AfterToday,
			ThisWeek,
			NextWeek,
			ThisMonth,
			NextMonth
		}
		
		public enum SPloginType
		{
			/// <summary>
			/// The explicit numbers keep each value fixed even if the members are reordered.
			/// </summary>
			NotSpecified = 0,
			WindowsAuthentication = 1,
			SharePointPrompt = 2,
			StoredNameAndPassword = 3
		}

		#endregion

		/// <summary>
		/// Returned by GetMeDisplay as the person filter entry that stands for the current user.
		/// </summary>
		public const string MeFilterKeyword = "Me";
		/// <summary>
		/// Separator MmTagToSpValue uses to join the tags it accepts into one column value.
		/// </summary>
		public const string ChoicesDelimiter = "; ";
		/// <summary>
		/// Compared exactly, and case-sensitively, with BaseColumn.Type by the IsSP…Property checks
		/// below.
		/// </summary>
		private static readonly string __userPropType = "User";
		private static readonly string __numberPropType = "Number";
		private static readonly string __calculatedPropType = "Calculated";
		/// <summary>
		/// Internal column names that MergeSchemas keeps even though IsSystemColumn marks them;
		/// every other system column is dropped from a merged schema.
		/// </summary>
		private static readonly HashSet<string> sRequiredSystemColumnNames = new HashSet<string>
		{
			"FileLeafRef",
			"FileRef",
			"FSObjType",
			"LinkTitle",
			"LinkFilename",
			"DocIcon",
			"LinkTitleNoMenu",
			"LinkFilename",
			"LinkFilenameNoMenu",
			"LinkTitle2",
			"FolderChildCount",
			"ContentTypeId",
			"FileDirRef",
			"ItemChildCount",
			"FilenameMenuNoLink",
			"FilenameNoLink",
			"URLNoMenu",
			"URLwMenu",
			"URLwMenu2",
		};
		#region -- Public Functions ---

		/// <summary>
		/// SharePoint's empty date is carried as DateTime.MaxValue, the same value GetSPNullDate
		/// returns, so only that exact value counts as empty.
		/// </summary>
		public static bool IsSPDateNull(DateTime spDate)
		{
			return spDate == DateTime.MaxValue;
		}

		public static string GetServerDisplayName(BaseConnector connector)
		{
			string result = string.Empty;

			// Locate the site connector.
			BaseConnector spContainer = connector;
			// Climbs the Container links to the topmost connector; connector itself must not be
			// null, since the loop reads its Container first.
			while (spContainer.Container != null)
			{
				spContainer = spContainer.Container;
			}
			if (spContainer != null)
			{
				result = spContainer.DynamicContainerDisplayName;
			}

			return result;
		}

		/// <summary>
		/// Walks from container up to the root and prepends each Site's absolute URI, so the path
		/// runs root first: for a root site R holding site S, with treeDelim {'|'}, the result is
		/// "R|S". Connectors that are not sites are passed through without adding anything. Each
		/// site is also added to siteInfos under its URI, so siteInfos must not already hold any of
		/// them, because SortedList.Add throws on a duplicate key.
		/// </summary>
		public static string BuildSiteIDTreePath(BaseConnector container, char[] treeDelim, SortedList<string, SPPartialSiteInfo> siteInfos)
		{
		   StringBuilder sb = new StringBuilder();
		   Site aSite = null;


		   while (container != null)
		   {
			  if (container is Site)
			  {
				 aSite = container as Site;

				 SPPartialSiteInfo info = new SPPartialSiteInfo(aSite.ID, aSite.DisplayName, GetSiteUriString(aSite));
				 siteInfos.Add(GetSiteUriString(aSite), info);
				 if (sb.Length > 0)
				 {
					sb.Insert(0, treeDelim);
				 }
				 sb.Insert(0, GetSiteUriString(aSite));
			  }
			  container = container.Container;
		   }

		   return sb.ToString();
		}

		public static string GetItemURL(List.ListTypes objType, Item spItem, bool useEditUrl)
		{
		   // Pages and Documents always use the file address, whatever useEditUrl says; only other
		   // list types choose between the edit and view addresses.
		   if (objType == List.ListTypes.Pages)
		   {
			  return SPUtils.GetItemURL(spItem, SPUtils.SPItemUriType.FileUri);
		   }
		   else if (objType == List.ListTypes.Documents)
		   {
			  return GetItemURL(spItem, SPUtils.SPItemUriType.FileUri);
		   }
		   else
		   {
			  if (useEditUrl)
			  {
				 return GetItemURL(spItem, SPUtils.SPItemUriType.EditUri);
			  }
			  else
			  {
				 return GetItemURL(spItem, SPUtils.SPItemUriType.ViewUri);
			  }
		   }
		}

		public static string GetItemURL(Item spItem, SPItemUriType uriType)
		{
		   // A missing address gives an empty string rather than null; the file address also needs
		   // the item's own Uri to be set.
		   string result = string.Empty;

		   switch (uriType)
		   {
			  case SPItemUriType.FileUri:
				 if (spItem.Uri != null && spItem.FileUri != null)
				 {
					result = spItem.FileUri.AbsoluteUri;
				 }
				 break;
			  case SPItemUriType.EditUri:
				 if (spItem.EditUri != null)
				 {
					result = spItem.EditUri.AbsoluteUri;
				 }
				 break;
			  case SPItemUriType.ViewUri:
				 if (spItem.DisplayUri != null)
				 {
					result = spItem.DisplayUri.AbsoluteUri;
				 }
				 break;
		   }

		   return result;
		}
		public static List GetListByID(Site aSite, string listID)
		{
			List result = null;
			// Linear scan comparing IDs case-insensitively through AreIdsEqual; braces are not
			// stripped, so "{x}" does not match "x". Returns null when no list matches.
			foreach (List aList in aSite.Lists)
			{
				if (AreIdsEqual(aList.ID, listID))
				{
					result = aList;
					break;
				}
			}

			return result;
		}

		public static void AddPredicate(Query spQuery, Predicate spPredicate)
		{
			if (spPredicate == null)
			{
				return;
			}
			
			// The first predicate takes the FirstPredicate conjunction and every later one takes
			// And, so all predicates added here are ANDed together; a null predicate is ignored.
			if (spQuery.Predicates.Count == 0)
			{
				spQuery.AddPredicate(Query.Conjunctions.FirstPredicate, spPredicate);
			}
			else
			{
				spQuery.AddPredicate(Query.Conjunctions.And, spPredicate);
			}
		}

		/// <summary>
		/// The keywords of a query that a filter shows: with exclude, those with a leading minus
		/// sign (the sign dropped), else the others; each in double quotes, e.g. "a" "b c".
		/// </summary>
		public static string GetKeywordSet(string keywords, bool exclude)
		{
			StringBuilder keywordSet = new StringBuilder();
			// A keyword is a word or a quoted phrase, each with or without a leading minus sign.
			foreach (Match keyword in Regex.Matches(keywords ?? string.Empty, "(-?)(?:\"([^\"]*)\"|([^\\s\"]+))"))
			{
				// Group 1 holds the minus sign, group 2 a quoted phrase and group 3 a bare word.
				// For a -b "c d" -"e" the result is "a" "c d" without exclude and "b" "e" with it;
				// the leading space of the first entry is removed by the final Trim.
				bool excluded = keyword.Groups[1].Length > 0;
				string value = keyword.Groups[2].Success ? keyword.Groups[2].Value.Trim() : keyword.Groups[3].Value;
				if (excluded == exclude && !Utils.IsBlank(value))
				{
					keywordSet.Append(" \"").Append(value).Append('"');
				}
			}
			return keywordSet.ToString().Trim();
		}

		/// <summary>
		/// A keyword must hold more than blanks and be no longer than a filter keyword field; unless
		/// silent, the user is told why one is refused.
		/// </summary>
		public static bool IsValidKeyword(string keyword, bool silent)
		{
			// A null or all-whitespace keyword is refused; the length limit is inclusive, so a
			// keyword exactly MaxFilterKeywordFieldLength characters long passes.
			bool valid = !string.IsNullOrWhiteSpace(keyword) && keyword.Length <= Utils.MaxFilterKeywordFieldLength;
			if (!valid && !silent)
			{
				UIMessaging.ShowErrorMsg(Utils.StringFormat(Resources.ErrMsg_InvalidKeyword, Utils.MaxFilterKeywordFieldLength.ToString()));
			}
			return valid;
		}

		/// <summary>
		/// The entry a person filter shows for the current user.
		/// </summary>
		public static string GetMeDisplay(SPColumnName columnName)
		{
			return MeFilterKeyword;
		}

		/// <summary>
		/// The entry a person filter shows for no restriction.
		/// </summary>
		public static string GetAnyoneDisplay(SPColumnName columnName)
		{
			return Resources.FilterValue_Anyone;
		}

		/// <summary>
		/// The column a filter on a field stands for, with the SharePoint type of that field.
		/// </summary>
		public static BaseColumn GetBaseColumn(SPColumnName columnName)
		{
			// Any member not listed below, such as Title, Description or ID, stays a Text column.
			string columnType = "Text";
			switch (columnName)
			{
				case SPColumnName.Author:
				case SPColumnName.AssignedTo:
				case SPColumnName.Editor:
				case SPColumnName.CheckoutUser:
					columnType = "User";
					break;
				case SPColumnName.Category:
				case SPColumnName.Status:
				case SPColumnName.Priority:
					columnType = "Choice";
					break;
				case SPColumnName.StartDate:
				case SPColumnName.EndDate:
				case SPColumnName.EventDate:
				case SPColumnName.DueDate:
				case SPColumnName.Modified:
				case SPColumnName.Created:
					columnType = "DateTime";
					break;
				case SPColumnName.PercentComplete:
					columnType = "Number";
					break;
			}
			return new BaseColumn(columnName.ToString(), columnType);
		}

		#region Misc utilities 

		public static string CreateQualifiedServerID( string listID, Item spItem)
		{
			// Braces are added only when the ID neither starts with "{" nor ends with "}": "abc"
			// with item ID 5 gives "{abc}5", while "{abc}" is used unchanged.
			if (!listID.StartsWith("{") && !listID.EndsWith("}"))
			{
				listID = "{" + listID + "}";
			}
			return  listID + spItem.ID;
		}


		public static string GetSiteUriString(Site aSite)
		{
			// The site's Uri must be set; its absolute form is also the key BuildSiteIDTreePath
			// uses for siteInfos.
			return aSite.Uri.AbsoluteUri;
		}

		public static Site GetTWSSSite(IActivityReporter reporter, SiteConnections.SPSiteConnection siteConnection)
		{
			return GetTWSSSite(reporter, siteConnection.SiteUrl, siteConnection.TryWindowsCredentialsFirst);
		}

		public static Site GetTWSSSite(IActivityReporter reporter, string siteUrl, bool tryWindowsCredentialsFirst = true)
		{
			// Returns null, after logging, when the URI cannot be built or the site cannot be
			// created. The cache is keyed by uri.ToString(); only a newly created site gets
			// UseUtcTime from the settings, and a cached site keeps the value it already had.
			Site result = null;
			try
			{
				Uri uri = General.BuildContainerUri(siteUrl);

				// Look for the site in the cache first.
				result = MMAppContext.Instance.SPCache.GetSite(uri.ToString());
				if( result == null )
				{
					result = new Site(reporter, uri, tryWindowsCredentialsFirst)
					{
						UseUtcTime = Settings.Default.UseUtcTime
					};

					MMAppContext.Instance.SPCache.AddSite(result);
				}
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, "Error creating site");
			}

			return result;
		}

		public static string GetThumbnailDir(List spList)
		{
			// Thumbnails are kept in one subfolder per list, named after the list ID with
			// characters invalid in paths removed.
			return Path.Combine(FileUtilities.RemoveInvalidPathSymbols(MMUtils.GetPath(MMUtils.SPAIDirectory.ItemThumbnails, true)), FileUtilities.RemoveInvalidPathSymbols(spList.ID));
		}

		public static GeneralDataType GetDataType(string SPColumnDataType)
		{
			// The match is case-sensitive; any type name not listed stays Unknown, which
			// GetComparisons treats like Text.
			GeneralDataType dtType = GeneralDataType.Unknown;
			switch (SPColumnDataType)
			{
				case "Text":
				case "File":
				case "Note":
				case "Guid":
				case "User":
				case "ModStat":
				case "UserMulti":
				case "Attachments":
				case "MultiChoice":
				case "Choice":
				case "URL":
					dtType = GeneralDataType.Text;
					break;
				case "Integer":
				case "Counter":
				case "Number":
				case "ContentTypeId":
				case "Currency":
					dtType = GeneralDataType.Numeric;
					break;
				case "Calculated":
					dtType = GeneralDataType.Calculated;
					break;
				case "DateTime":
					dtType = GeneralDataType.Date;
					break;
				case "Boolean":
					dtType = GeneralDataType.Boolean;
					break;
				case "LookupMulti":
				case "Lookup":
				case "Computed":
					dtType = GeneralDataType.Text;
					break;
			}

			return dtType;
		}

		public static bool IsSPUserProperty(BaseColumn column)
		{
			// The null-conditional makes a null column give false, since a null type never equals
			// "User".
			return column?.Type == __userPropType;
		}

		public static bool IsSPNumberProperty(BaseColumn column)
		{
			return column?.Type == __numberPropType;
		}

		public static bool IsSPCalculatedProperty(BaseColumn column)
		{
			return column?.Type == __calculatedPropType;
		}

		public static bool IsReadOnlyColumn(BaseColumn column)
		{
			// Unlike the checks above, column must not be null. A person column is read-only only
			// when it allows several assignments; a single-assignment person column stays
			// writable.
			return column.IsCalculated || column.ReadOnly || (column is PersonOrGroup && (column as PersonOrGroup).SupportsMultipleAssignments) || column is Lookup || column is Computed || column is Attachments || column is Location || column is Geolocation || column is Thumbnail; // Read only columns: IsCalculated, Computed;
		}

		public static bool IsColumnWithDateTimeValue(BaseColumn column)
		{
			// True for date columns and for computed columns whose result type is DateTime; for
			// any other column the as-cast yields null and the comparison fails.
			return column is DateAndTime || (column as Computed)?.ResultType == "DateTime";
		}

		public static bool ShouldAddToTopic(FieldSwitch fieldSwitch, bool inViewOnly = true)
		{
			// With inViewOnly false only FromService matters; with the default true the field must
			// also be in the view.
			return (!inViewOnly || fieldSwitch.InView) && fieldSwitch.FromService;
		}

		public static string GetIdentityUri(Item spItem)
		{
			// An item without a Uri has no identity and gives an empty string.
			if (spItem.Uri == null)
			{
				return string.Empty;
			}
			return spItem.Uri.AbsoluteUri;
		}

		public static string GetListTypeDisplay(List.ListTypes listType)
		{
			string result = string.Empty;
			// Pages use the Images label and Survey shares the Custom label; a list type not
			// listed gives an empty string. Ampersands, used for access keys in the labels, are
			// removed.
			switch (listType)
			{
				case List.ListTypes.Announcements:
					result = Resources.Wiz_SelectListType_Announcements;
					break;
				case List.ListTypes.Events:
					result = Resources.Wiz_SelectListType_Calendar;
					break;
				case List.ListTypes.Documents:
					result = Resources.Wiz_SelectListType_Docs;
					break;
				case List.ListTypes.Links:
					result = Resources.Wiz_SelectListType_Links;
					break;
				case List.ListTypes.Issues:
					result = Resources.Wiz_SelectListType_Issues;
					break;
				case List.ListTypes.Tasks:
					result = Resources.Wiz_SelectListType_Tasks;
					break;
				case List.ListTypes.Pages:
					result = Resources.Wiz_SelectListType_Images;
					break;
				case List.ListTypes.Custom:
					result = Resources.Wiz_SelectListType_Custom;
					break;
				case List.ListTypes.Survey:
					result = Resources.Wiz_SelectListType_Custom;
					break;
			}
			return Utils.StripAmpersands(result);
		}

		public static string StripSPID(string spVal, bool requireSemiColon = false)
		{
	
			// Splits on ';', drops the bare type names float, int, decimal, boolean and datetime,
			// and removes every '#'. "float;#12.5" gives "12.5" and "1;#Title" gives "1, Title". A
			// part holding a comma, or every part when requireSemiColon is set and any part has
			// one, gets a trailing ';' and is joined with a space: "a,b;#c" with requireSemiColon
			// gives "a,b; c;". Null or empty input gives an empty string.
			string result = string.Empty;
			if (!string.IsNullOrEmpty(spVal))
			{
				var strArray = spVal.Split(new char[] { ';' });
				bool foundDate = false;
				if (requireSemiColon)
				{
					foreach (var str in strArray)
					{
						if (str.IndexOf(',') >= 0)
						{
							foundDate = true;
						}
					}
				}
				foreach (var str2 in strArray)
				{
					if ((str2 != "float") && (str2 != "int") && (str2 != "decimal") && (str2 != "boolean") && (str2 != "datetime"))
					{
						var val = str2.Replace("#", string.Empty);
						if (!string.IsNullOrEmpty(val))
						{
							if (foundDate || val.IndexOf(',') >= 0)
							{
								val = val + ";";
								if (result.Length > 0)
								{
									result = result + " ";
								}
							}
							else if (result.Length > 0)
							{
								result = result + ", ";
							}
							result = result + val;
						}
					}
				}
			}
			return result;
		}

		public static string GetSPFolderPath(Item spFolderItem)
		{
			string folderPath = string.Empty;

			try
			{
				// FileRef holds the folder's server-relative path, which may carry the "id;#"
				// prefix StripSPID removes. Any failure is logged and an empty path returned.
				folderPath = spFolderItem.GetAttributeValue("FileRef", false);
				folderPath = SPUtils.StripSPID(folderPath, false);
			}
			catch (Exception e)
			{
				Logging.LogException(e, "Error getting folder name.");
			}
			return folderPath;
		}

		public static string GetTWSSErrorMessage( BaseConnector connector )
		{
			// Only this one message prefix is swapped for a resource string; any other connector
			// message is shown as it is, and Message must not be null.
			if( connector.Message.StartsWith( "The server was not found" ))
			{
				return Resources.ErrMsgTWSS_ServerNotFound;
			}

			return connector.Message;
		}

		#endregion

		#region Comparisons

		public static IEnumerable<Predicate.Comparisons> GetComparisons( GeneralDataType dataType, bool includeNullChecks = false )
		{
			// The method is an iterator, so nothing runs until the result is enumerated. Numeric,
			// Calculated and Date share the full ordering set, Text and Unknown add BeginsWith and
			// Contains, and Boolean and any other type get only Eq and NotEq.
			switch( dataType )
			{
				case GeneralDataType.Numeric:
				case GeneralDataType.Calculated:
					yield return Predicate.Comparisons.Eq;
					yield return Predicate.Comparisons.Gt;
					yield return Predicate.Comparisons.Gte;
					yield return Predicate.Comparisons.Lt;
					yield return Predicate.Comparisons.Lte;
					yield return Predicate.Comparisons.NotEq;
					break;
				case GeneralDataType.Boolean:
					yield return Predicate.Comparisons.Eq;
					yield return Predicate.Comparisons.NotEq;
					break;
				case GeneralDataType.Unknown:
				case GeneralDataType.Text:
					yield return Predicate.Comparisons.Eq;
					yield return Predicate.Comparisons.BeginsWith;
					yield return Predicate.Comparisons.Contains;
					yield return Predicate.Comparisons.NotEq;
					break;
				case GeneralDataType.Date:
					yield return Predicate.Comparisons.Eq;
					yield return Predicate.Comparisons.Gt;
					yield return Predicate.Comparisons.Gte;
					yield return Predicate.Comparisons.Lt;
					yield return Predicate.Comparisons.Lte;
					yield return Predicate.Comparisons.NotEq;
					break;
				default:
					yield return Predicate.Comparisons.Eq;
					yield return Predicate.Comparisons.NotEq;
					break;
			}
			// The null checks always come last, after the type's own comparisons.
			if( includeNullChecks )
			{
				yield return Predicate.Comparisons.IsNull;
				yield return Predicate.Comparisons.IsNotNull;
			}
		}

		/// <summary>
		/// A Text list yields Contains, a Numeric list Eq, a list with neither its first entry, and
		/// an empty list the enum's zero value.
		/// </summary>
		public static Predicate.Comparisons GetDefaultComparison( IEnumerable<Predicate.Comparisons> availableComparisons )
		{
			// Default to contains, use equals, or just take the first.
			return availableComparisons.Contains( Predicate.Comparisons.Contains ) ? Predicate.Comparisons.Contains :
				availableComparisons.Contains( Predicate.Comparisons.Eq ) ? Predicate.Comparisons.Eq : availableComparisons.FirstOrDefault();
		}

		/// <summary>
		/// The display text of a comparison for a data type (the labels of ComparisonsConverter);
		/// a comparison the type does not offer gives an empty string.
		/// </summary>
		public static string ComparisonToText( GeneralDataType dataType, Predicate.Comparisons comparison )
		{
			// A new converter is built on each call, so the labels always come from
			// ComparisonsConverter.
			return new UI_Components.Converters.ComparisonsConverter().Convert( comparison, dataType );
		}

		/// <summary>
		/// The comparison whose display text this is, whatever its data type (the labels differ
		/// between types); other text gives Unspecified.
		/// </summary>
		public static Predicate.Comparisons TextToComparison( string text )
		{
			UI_Components.Converters.ComparisonsConverter converter = new UI_Components.Converters.ComparisonsConverter();
			// Types are tried in declaration order and the first one that recognises the text
			// wins, so a label shared by several types resolves through the earliest, starting
			// with Unknown.
			foreach( GeneralDataType dataType in Enum.GetValues( typeof( GeneralDataType ) ) )
			{
				Predicate.Comparisons comparison = (Predicate.Comparisons)converter.ConvertBack( text, typeof( Predicate.Comparisons ), dataType, null );
				if( comparison != Predicate.Comparisons.Unspecified )
				{
					return comparison;
				}
			}
			return Predicate.Comparisons.Unspecified;
		}

		#endregion

		#region Sync operations

		internal static SortedList<BaseColumn, object> MmValuesToSpValues(Site spSite, List spList, Item spItem, Topic topic, IEnumerable<ColumnValue> values, bool showErrors, ref bool updateRequired)
		{
			// Each column can be added once: a second value for the same column throws in Add and
			// is dropped by the catch below, as is any value that fails conversion, so one bad
			// value never stops the rest.
			SortedList<BaseColumn, object> spValues = new SortedList<BaseColumn, object>();
			foreach (var columnValue in values)
			{
				try
				{
					switch (columnValue.TopicField)
					{
						case TopicField.Text:
						case TopicField.Notes:
						case TopicField.PrimaryLink:
						case TopicField.TaskStart:
						case TopicField.TaskEnd:
						case TopicField.StartInFuture:
						case TopicField.TaskSymbol1:
						case TopicField.TaskSymbol2:
						case TopicField.TaskSymbol3:
						case TopicField.TaskSymbol4:
						case TopicField.TaskInfoXhtmlMM:
						case TopicField.ToDoXhtml:
							// These fields pass their value to SharePoint without conversion.
							spValues.Add(columnValue.Column, columnValue.Value);
							break;
						case TopicField.Priority:
							// The topic priority is an index into the column's choices;
							// GetPriorityValue turns it into the choice text and clamps it when
							// out of range.
							int priorityIndex = Convert.ToInt32(columnValue.Value);
							string priorityValue = SPUtils.GetPriorityValue(columnValue.Column, priorityIndex, showErrors, ref updateRequired);
							spValues.Add(columnValue.Column, priorityValue);
							break;
						case TopicField.Progress:
							double? spPercentValue = MMSPTranslator.ConvertTaskPercentMMtoSP(Convert.ToInt32(columnValue.Value));
							spValues.Add(columnValue.Column, spPercentValue);
							break;
						case TopicField.StartDate:
						case TopicField.DueDate:
							var spDateValue = MMSPTranslator.ConvertDateTimeMMtoSP(Convert.ToDateTime(columnValue.Value));
							spValues.Add(columnValue.Column, spDateValue);
							break;
						case TopicField.Tag:
							string spTagValue = string.Empty;
							// A tag or resource value equal to the item's current value is left
							// out, so only changed columns are written.
							if ( !MmTagToSpValue(columnValue, spItem, showErrors, ref updateRequired, out spTagValue))
							{
								continue;
							}
							spValues.Add(columnValue.Column, spTagValue);
							break;
						case TopicField.Resource:
							string spResourcesValue = string.Empty;
							if ( !MmResourcesToSpValue(columnValue, spSite, spItem, topic, showErrors, ref updateRequired, out spResourcesValue))
							{
								continue;
							}
							spValues.Add(columnValue.Column, spResourcesValue);
							break;
						// These fields are never written to SharePoint from here.
						case TopicField.TaskInfo:
						case TopicField.Hyperlink:
						case TopicField.ToDo:
							break;
						default:
							spValues.Add(columnValue.Column, columnValue.Value);
							break;
					}
				}
				catch (Exception)
				{
				}
			}
			return spValues;
		}
		internal static bool MmResourcesToSpValue(ColumnValue columnValue, Site spSite, Item spItem, Topic topic, bool showErrors, ref bool updateRequired, out string spValue)
		{
			spValue = string.Empty;
			var mmResources = MMUtils.SplitResources(Convert.ToString(columnValue.Value));
			// Several resources on a column that is not a person column, or that takes only one
			// assignment, are reported and flag updateRequired, but the full value is still built
			// below.
			if (mmResources.Length > 1)
			{
				var userColumn = columnValue.Column as PersonOrGroup;
				if (userColumn == null)
				{
					if (showErrors)
					{
						UIMessaging.ShowInModelessMessage(Resources.Resources_SPAssignedToColumn_NotFound);
					}
					updateRequired = true;
				}
				else if (!userColumn.SupportsMultipleAssignments)
				{
					if (showErrors)
					{
						UIMessaging.ShowInModelessMessage(Resources.Resources_SingleAssignment_Warning);
					}
					updateRequired = true;
				}
			}

			var notSupportedbySPResources = new List<string>();
			var notFoundSPResources = new List<string>();
			var allPersonOrGroups = spSite.Members.Concat<Member>(spSite.Groups);
			foreach (var resourceName in mmResources)
			{
				var lowerCasemmResource = resourceName.ToLowerInvariant();
				// Matches by display name, case-insensitively, taking the first member and then
				// the first group found. Matches build "id;#name" pairs joined by ";#": resources
				// X and Y with IDs 7 and 9 give "7;#X;#9;#Y", using SharePoint's spelling of each
				// name.
				var member = allPersonOrGroups.FirstOrDefault<Member>(m => lowerCasemmResource == m.DisplayName.ToLowerInvariant());
				if (member != null)
				{
					if (spValue.Length > 0)
					{
						spValue = spValue + @";#";
					}
					spValue = spValue + member.ID + @";#" + member.DisplayName;
				}
				else
				{
					// The COM wrapper is disposed after each check so the task object is released.
					// Whether conditional formatting locks the resource decides which of the two
					// messages reports it.
					using (var task = ComUtilities.CreateComObjectWrapper(topic.Task))
					{
						if (task.Item.IsResourceRemovingLockedByConditionalFormatting(resourceName))
						{
							notSupportedbySPResources.Add(resourceName);
						}
						else
						{
							notFoundSPResources.Add(resourceName);
						}
					}
				}
			}

			if (notFoundSPResources.Count > 0)
			{
				if (showErrors)
				{
					UIMessaging.ShowInModelessMessage(Resources.Resources_MMResourcesNotFoundInSharePoint + " " + string.Join(",", notFoundSPResources.ToArray()));
				}
				updateRequired = true;
			}
			if (notSupportedbySPResources.Count > 0)
			{
				if (showErrors)
				{
					UIMessaging.ShowInModelessMessage(string.Format(Resources.Resources_MMResourcesAreNotSupportedBySharePoint, string.Join(",", notSupportedbySPResources.ToArray())));
				}
				updateRequired = true;
			}

			// True only when the built value differs from the item's current value; the messages
			// and updateRequired are set either way.
			return spItem.GetAttributeValue(columnValue.Column, true) != spValue;
		}

		internal static bool MmTagToSpValue(ColumnValue columnValue, Item spItem, bool showErrors, ref bool updateRequired, out string spValue)
		{
			Debug.Assert(columnValue.TopicField == TopicField.Tag);

			spValue = string.Empty;
			var setSingleTag = false;
			var mmCategories = Convert.ToString(columnValue.Value);
			var mmTags = General.SplitChoices(mmCategories);
			var choiceColumn = columnValue.Column as Choice;
			if (mmTags.Length > 1 && choiceColumn != null && !choiceColumn.AllowMultiValue)
			{
				setSingleTag = true;
				updateRequired = true;
				if (showErrors)
				{
					UIMessaging.ShowInModelessMessage(Resources.Categories_SingleValue_Warning);
				}
			}
			// True when the column is not a Choice column at all or allows fill-in values.
			bool choiceFillIntOrUnspecified = choiceColumn?.AllowFillIn ?? true;
			// Tags are filtered only when the column restricts its choices, or when a single-value
			// column gets several tags; otherwise the topic's string is passed through as it is.
			if (!choiceFillIntOrUnspecified || setSingleTag && mmTags.Length > 1)
			{
				List<string> valuesToUse = new List<string>();
				List<string> valuesRejected = new List<string>();
				// The lowercased choice set is built only for restricted columns; when it is null,
				// the short-circuit in the loop never reads it.
				HashSet<string> choices = !choiceFillIntOrUnspecified ? new HashSet<string>(choiceColumn.Choices.Select(item => item.ToLowerInvariant())) : null;

				foreach (var tag in mmTags)
				{
					// A tag is kept when it is allowed and, for a single-value column, only if
					// nothing has been kept yet. With choices {A, B} on a multi-value column, tags
					// a and c keep a in its own casing and reject c; on a single-value fill-in
					// column, tags a and b keep a and reject b.
					if (choiceFillIntOrUnspecified || choices.Contains(tag.ToLowerInvariant()))
					{
						if (!setSingleTag || !valuesToUse.Any())
						{
							valuesToUse.Add(tag);
							continue;
						}
					}
					valuesRejected.Add(tag);
				}

				if (valuesRejected.Count > 0)
				{
					if (showErrors)
					{
						UIMessaging.ShowInModelessMessage(Resources.Categories_SPCategoriesNotFound + " " + string.Join(", ", valuesRejected.ToArray()));
					}
					updateRequired = true;
				}

				spValue = string.Join(ChoicesDelimiter, valuesToUse);
			}
			else
			{
				spValue = mmCategories;
			}

			// True only when the resulting value differs from the item's current value.
			return spItem.GetAttributeValue(columnValue.Column, false) != spValue;
		}

		public static string GetPriorityValue(BaseColumn column, int priorityIndex, bool showModelessDialogErrors, ref bool updateRequired)
		{
			string result = string.Empty;
			// The index is one-based: 0 or below gives an empty string, as does a column that is
			// not a Choice column or has no choices.
			if (priorityIndex > 0)
			{
				List<string> choices = (column as Choice)?.Choices;
				if (choices != null && choices.Any())
				{
					// An index past the end is clamped to the last choice and flags
					// updateRequired: with choices High, Normal, Low, index 2 gives Normal and
					// index 5 gives Low.
					if (priorityIndex > choices.Count)
					{
						if (showModelessDialogErrors)
						{
							var args = new object[] { choices.LastOrDefault() };
							string message = ErrorHandling.GetErrorCodeMessage(CommandErrors.ErrorCode.PriorityOutOfRange, args);
							if (!string.IsNullOrEmpty(message))
							{
								UIMessaging.ShowInModelessMessage(message);
							}
						}
						priorityIndex = choices.Count;
						updateRequired = true;
					}
					result = choices[priorityIndex - 1];
				}
			}
			return result;
		}

		public static DateTime GetSPNullDate()
		{
			// Same sentinel that IsSPDateNull tests for.
			return DateTime.MaxValue;
		}

		public static List.ListTypes GetListType(List aList)
		{
			if (aList == null)
			{
				// A null list gives the enum's zero value.
				return default(List.ListTypes);
			}

			return aList.ListType;
		}

		public static string ReplaceRelativeUrl(Item spItem, string html)
		{
			var notes = HttpUtility.HtmlDecode(html);
			try
			{
				var imgRegx1 = @"<\s*img\s*[\s\w/%.""'=&#;:]*src=\s*['|""](/[\w/%.&#;: ]+)['|""][\s\w/%.""'=&#;:]*/\s*>";
				var imgRegx = new Regex(imgRegx1, RegexOptions.IgnoreCase);
				var imgMatchs = imgRegx.Matches(notes);
				// If the list's container is not a Site the lookup fails and the catch returns the
				// text as rewritten so far.
				var spSite = spItem.ContainingList.Container as Site;
				foreach (Match match in imgMatchs)
				{
					var uri = new Uri(spSite.Uri, match.Groups[1].Value);
					var originalValue = match.Groups[0].Value;
					var replacedValue = originalValue.Replace(match.Groups[1].Value, uri.AbsoluteUri);
					// Replace swaps every identical occurrence of the tag, so repeated tags are
					// handled by their first match.
					notes = notes.Replace(match.Groups[0].Value, replacedValue);
				}
				var hrefRegx1 = @"<\s*a\s*[\s\w/%.""'=&#;:]*href=\s*['|""](/[\w/%.&#;: ]+)['|""][\s\w/%.""'=&#;:]*\s*>";
				var hrefRegx = new Regex(hrefRegx1, RegexOptions.IgnoreCase);
				var hrefMatchs = hrefRegx.Matches(notes);
				foreach (Match match in hrefMatchs)
				{
					var uri = new Uri(spSite.Uri, match.Groups[1].Value);
					var originalValue = match.Groups[0].Value;
					var replacedValue = originalValue.Replace(match.Groups[1].Value, uri.AbsoluteUri);
					notes = notes.Replace(match.Groups[0].Value, replacedValue);
				}
			}
			catch
			{
			}
			return notes;
		}

		public static void ReplaceUnsupportedImgTags(Item spItem, Notes aNotes)
		{
			// SharePoint supports&#61; tag with a relative path, but MindManager does not support such tag.
			// we have to inline the image files our self and replace the img tags.
			var tempName = "_Link_To_Image_=";
			// Sources starting with mmnotes: are left alone, since those are already embedded
			// images.
			var imgRegx1 = @"<\s*img\s*[\s\w/%.""'=&#;:]*src=\s*['|""](?!mmnotes:)([\w/%.&#;: ]+)['|""][\s\w/%.""'=&#;:]*/\s*>";
			var content = aNotes.TextXHTML;
			var imgRegx = new Regex(imgRegx1, RegexOptions.IgnoreCase);
			var imgMatchs = imgRegx.Matches(content);
			// Each distinct source, compared case-insensitively, is downloaded once into a
			// temporary directory. Its tags are replaced in the XHTML by a marker of the form
			// _Link_To_Image_="source", and the markers are then found in the notes and swapped
			// for embedded images.
			if (imgMatchs.Count > 0)
			{
				var downloadedImage = new SortedList<string, string>();
				var tempDir = FileUtilities.GetTemporaryDirectory();
				using (var tempFiles = new TempFileCollection(tempDir))
				{
					foreach (Match match in imgMatchs)
					{
						var wasProcessed = downloadedImage.ContainsKey(match.Groups[1].Value.ToLowerInvariant());
						if (!wasProcessed)
						{
							// The captured source must be an absolute URI; a relative one is
							// skipped and keeps its original tag.
							if (!Uri.TryCreate(match.Groups[1].Value, UriKind.Absolute, out var fileUrl))
							{
								continue;
							}
							var ext = Path.GetExtension(match.Groups[1].Value);
							var tempFile = Path.Combine(tempFiles.TempDir, Path.GetRandomFileName() + ext);
							// A failed download leaves wasProcessed false, so that tag keeps its
							// original text.
							if (DownloadFile(spItem, fileUrl, tempFile))
							{
								downloadedImage.Add(match.Groups[1].Value.ToLowerInvariant(), tempFile);
								tempFiles.AddFile(tempFile, false);
								wasProcessed = true;
							}
						}
						if (wasProcessed)
						{
							content = content.Replace(match.Groups[0].Value, tempName + "\"" + match.Groups[1].Value + "\"");
						}
					}
					aNotes.TextXHTML = content;
					// Each pass removes the marker it found, so searching again from the start
					// moves on to the next one; a marker whose source was not downloaded is
					// removed without an image.
					int pos = aNotes.Find(tempName, 0);
					while (pos > 0)
					{
						// The cursor is placed just past the marker and its opening quote before
						// searching for the closing quote.
						aNotes.CursorPosition = pos + tempName.Length + 1;
						int end = aNotes.Find("\"", 0);
						if (end > pos)
						{
							aNotes.SetSelection(pos, end + 1);
							string fileUri = aNotes.SelectedText;
							fileUri = fileUri.Replace(tempName, string.Empty);
							fileUri = fileUri.Replace("\"", string.Empty);
							aNotes.SelectedText = string.Empty;
							string file;
							if (downloadedImage.TryGetValue(fileUri.ToLowerInvariant(), out file))
							{
								aNotes.CursorPosition = pos;
								aNotes.InsertImageHyperlink(fileUri, file, "");
							}
						}
						pos = aNotes.Find(tempName, 0);
					}
				}
				// Disposing the collection deletes the downloaded files, which are no longer
				// needed once the images are inserted; the directory is then removed if empty.
				FileUtilities.DeleteEmptyDirectory(tempDir);
			}
		}

		public static bool HasHtmlContent(Item spItem, string columnName, string text)
		{
			var isHtml = false;
			// Text counts as HTML only when it is empty or holds tags and the column is a
			// multi-line text column that is not plain text; an unknown column name gives false.
			if (string.IsNullOrEmpty(text) || Utils.ContainTags(text))
			{
				BaseColumn baseColumn;
				if (spItem.Schema.TryGetValue(columnName, out baseColumn))
				{
					var multiLinedTextColumn = baseColumn as MultipleText;
					if (multiLinedTextColumn != null && multiLinedTextColumn.TextType != MultipleText.TextTypes.PlainText)
					{
						isHtml = true;
					}
				}
			}
			return isHtml;
		}

		public static bool DownloadFile(Item spItem, Uri fileUri, string fileName)
		{
			bool result = false;
			try
			{
				// The download uses the authorization for the item's site, so the list's container
				// must be a Site.
				using (var stream = REST.IO.Download(AuthorizationsManager.GetAuthorization(((spItem.ContainingList.Container) as Site).Uri), fileUri, "*"))
				{
					// An empty seekable stream writes no file and gives false; a stream that
					// cannot seek is always copied. FileMode.Create overwrites an existing file.
					if (stream != null && (stream.CanSeek == false || stream.Length != 0))
					{
						using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None, 4096, true) )
						{
							stream.CopyTo(fs);
							result = true;
						}
					}
				}
			}
			catch (Exception)
			{
				// There could be a lot of errors caused by SharePoint internal configuration, which can not be resolved by our dev.
				result = false;
			}
			return result;
		}

		internal static string NormalizeId(string id)
		{
			// Only an ID wrapped in braces is changed: "{ABC}" gives "abc". Anything else,
			// including null, comes back as it was, case and all.
			string result = id;
			if (id != null && id.StartsWith("{") && id.EndsWith("}"))
			{
				result = id.Trim("{}".ToCharArray()).ToLowerInvariant();
			}

			return result;
		}

		internal static bool AreIdsEqual(string id1, string id2)
		{
			// Case-insensitive and culture-invariant; two nulls count as equal.
			return string.Equals(id1, id2, StringComparison.InvariantCultureIgnoreCase);
		}

		internal static bool IsUsableViewFilter(List.ListTypes listType, O365Comm.Connectors.View spView)
		{
			// There are some view types (thumbnails, repair, combine) that we use in the wizard for other purposes, but aren't
			// appropriate to use as a filter in views we create. Make sure we don't create any of these filters.
			if (listType == List.ListTypes.Documents && spView != null)
			{
				string viewNameToCheck = spView.ServerRelativeUrl.ToLowerInvariant();

				if (viewNameToCheck.EndsWith("combine.aspx")
					|| viewNameToCheck.EndsWith("repair.aspx")
					|| viewNameToCheck.EndsWith("thumbnails.aspx"))
				{
					return false;
				}
			}
			return true;
		}

		internal static HashSet<BaseColumn> MergeSchemas(IEnumerable<IReadOnlyDictionary<string, BaseColumn>> schemas, bool removeComputedDuplicates = true)
		{
			// Columns equal by name and type collapse into one entry, and the first schema to
			// define a column keeps it.
			var result = new HashSet<BaseColumn>(ColumnEqualityComparer.NameAndTypeComparer);
			// Cloning is needed only when more than one schema is merged, since only then are the
			// merged Choice and person columns changed below.
			var bCloneColumns = schemas.Skip(1).Any(); // to avoid polluting internal collections, clone choice and person, used for site columns

			foreach (var schema in schemas)
			{
				// skip the 'Version' and '_UIVersionString' system columns as MindManager does not use versioning.
				foreach (var keyValuePair in schema)
				{
					var column = keyValuePair.Value;
					if (column.IsSystemColumn() && !sRequiredSystemColumnNames.Contains(keyValuePair.Key))
					{
						continue;
					}
					// skip calculated columns defined in the schema (based on another displayName)
					if (removeComputedDuplicates && column.IsCalculated && !string.IsNullOrEmpty(column.DisplayNameSrcField) && schema.ContainsKey(column.DisplayNameSrcField))
					{
						continue;
					}
					if (bCloneColumns && (column is Choice || column is PersonOrGroup))
					{
						// Only Choice and person columns are cloned, because those are the only
						// ones whose stored entry is changed when a later schema repeats them.
						column = column.Clone();
					}
					if (!result.Add(column))
					{
						// column was defined before
						BaseColumn exist;
						// For a repeated Choice column, the stored entry gains any choice it lacks
						// and allows fill-in if any schema does; for a repeated person column it
						// allows group selection if any schema does. Repeats of other column types
						// are ignored.
						if (keyValuePair.Value is Choice choiceCol && result.TryGetValue(keyValuePair.Value, out exist))
						{
							if (exist is Choice exsChoice)
							{
								if (exsChoice.Choices == null)
								{
									exsChoice.Choices = new List<string>();
								}
								(column as Choice).Choices?.ForEach(ch => { if (!exsChoice.Choices.Contains(ch)) exsChoice.Choices.Add(ch); });
								if (!exsChoice.AllowFillIn && (column as Choice).AllowFillIn)
								{
									exsChoice.AllowFillIn = true;
								}
							}
						}
						else if (keyValuePair.Value is PersonOrGroup userCol && result.TryGetValue(keyValuePair.Value, out exist))
						{
							if (exist is PersonOrGroup exsUser)
							{
								if (exsUser.AllowGroupSelection == false && userCol.AllowGroupSelection == true)
								{
									exsUser.AllowGroupSelection = true;
								}
							}
						}
					}
				}
			}
			return result;
		}

		#endregion
		#endregion
	}
}
