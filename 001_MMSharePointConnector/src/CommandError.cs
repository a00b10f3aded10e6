/*
 * Records failures of SharePoint operations and collects them for a command. Each CommandError
 * holds the operation, an error code, a details string, the SharePoint context and extra data. At
 * construction it takes its Key from a static counter shared by every instance in the process.
 * CommandErrors keeps these errors in a list that callers add to, count and search by code. Static
 * helpers turn an operation name or a REST SharePoint exception into the matching enum value, and
 * fall back to Unknown when neither fits.
 */
using System;
using System.Collections.Generic;
using MMHelpers = MMSharePointConnector.MMHelpers;
using Data = MMSharePointConnector.Data;

namespace MMSharePointConnector
{
	public class CommandError
	{
		/// <summary>
		/// Static, so numbering runs across every CommandError and every CommandErrors list, not
		/// per collection.
		/// </summary>
		static int counter;	// creates a unique key for the errors based on a session counter

		public CommandError(CommandErrors.SPOperation operation, CommandErrors.ErrorCode error, string errorDetails, 
			Data.SharePointContext spContext, object[] errorData)
		{
			this._operation = operation;
			this._errorCode = error;
			this._details = errorDetails;
			this._spContext = spContext;
			this._errorData = errorData;
			this.initialize();
		}

		/// <summary>
		/// Use this overload when the operation and error code are not known: both become Unknown,
		/// so ContainsError only matches them through ErrorCode.Unknown.
		/// </summary>
		public CommandError(string errorDetails, Data.SharePointContext spContext, object[] errorData = null)
		{
			this._operation = CommandErrors.SPOperation.Unknown;
			this._errorCode = CommandErrors.ErrorCode.Unknown;
			this._details = errorDetails;
			this._spContext = spContext;
			this._errorData = errorData;
			this.initialize();
		}

		private CommandErrors.SPOperation _operation;
		public CommandErrors.SPOperation Operation
		{
			get { return _operation; }
			set { _operation = value; }
		}

		private CommandErrors.ErrorCode _errorCode;
		public CommandErrors.ErrorCode Error
		{
			get { return _errorCode; }
			set { _errorCode = value; }
		}

		private Data.SharePointContext _spContext;
		public Data.SharePointContext SPContext
		{
			get { return _spContext; }
			set { _spContext = value; }
		}

		private object[] _errorData;
		public object[] ErrorData
		{
			get { return _errorData; }
			set { _errorData = value; }
		}

		private string _details = "";
		public string Details
		{
			get { return _details; }
			set { _details = value; }
		}

		private string _key = "";
		public string Key
		{
			get { return _key; }
			set { _key = value; }
		}

		/// <summary>
		/// Both constructors call this, so keys follow construction order: the first error built in
		/// the process gets "1", the next "2". The public Key setter can overwrite the value later.
		/// </summary>
		private void initialize()
		{
			counter++;	// increment counter
			this._key = counter.ToString();	// create unique key
		}

		public string ToLogString()
		{
			// The text format comes entirely from ErrorHandling.GetErrorSummary, which receives
			// this whole object.
			return ErrorHandling.GetErrorSummary(this);
		}

	}

	public class CommandErrors
	{
		public enum ErrorCode
		{
			Unknown,
			Cancel,
			CantGetSite,
			BlankTitle,
			ResourceCantBeTranslated,
			PriorityOutOfRange,
			ItemDoesNotExist,
			InsufficientAccess,
			ListDataValidationException,
			InvalidClientQueryException
		}

		public enum SPOperation
		{
			Unknown,
			TestConnection,
			GetLists,
			ReadList,
			ReadSchema,
			ReadViews,
			ReadView,
			GetSiteInfo,
			GetSubSites,
			CreateItem,
			UpdateItem,
			SyncSite,
			SyncList,
			SearchSite,
			GetMembers,
			GetGroups,
			GetItemRTF,
			RetrieveItem,
			RetrieveItems,
			RetrieveChoices,
			CancelCommand,
			DeleteTopics,
			RefreshMapPart,
			UpdateMapPartTopics,
			UpdateMapPartListTopics,
			SyncOptins,
			UpdateOptins
		}

		private int _maxErrorCount = 100;
		/// <summary>
		/// Errors are kept in insertion order, and duplicates are allowed.
		/// </summary>
		private List<CommandError> _errors = new List<CommandError>();

		public void Add(CommandErrors.SPOperation operation, CommandErrors.ErrorCode errorCode, string errorDetails,
			Data.SharePointContext spContext, object[] errorData)
		{
			CommandError error = new CommandError(operation, errorCode, errorDetails, spContext, errorData);
			this.Add(error);
		}

		public void Add(string errorDetails, Data.SharePointContext spContext, object[] errorData)
		{
			CommandError error = new CommandError(errorDetails, spContext, errorData);
			this.Add(error);
		}

		/// <summary>
		/// The other two Add overloads build a CommandError and pass it here.
		/// </summary>
		public void Add(CommandError newError)
		{
			this._errors.Add(newError);
		}

		public int Count
		{
			get { return this._errors.Count; }			
		}

		public List<CommandError> Items
		{
			// Returns the live list rather than a copy, so callers that change it change this
			// collection.
			get { return this._errors; }
		}

		public int MaxErrorCount
		{
			get { return this._maxErrorCount; }
			set { this._maxErrorCount = value; }
		}

		/// <summary>
		/// Scans in order and stops at the first match. An empty list returns false.
		/// </summary>
		public bool ContainsError(CommandErrors.ErrorCode errCode)
		{
			bool contains = false;
			foreach (CommandError err in _errors)
			{
				if (err.Error == errCode)
				{
					contains = true;
					break;
				}
			}
			return contains;
		}

		/// <summary>
		/// Blank input returns Unknown without trying to parse. Matching ignores case, so
		/// "getlists" gives GetLists. A numeric string such as "3" also parses, to ReadList.
		/// </summary>
		public static CommandErrors.SPOperation StringToOperation(string operationStr)
		{
			SPOperation operation = SPOperation.Unknown;

			try
			{
				if (!Utils.IsBlank(operationStr))
					operation = (SPOperation)System.Enum.Parse(typeof(SPOperation), operationStr, true);
			}
			catch (Exception ex)
			{
				// Names that do not parse are logged and treated as Unknown instead of being
				// thrown to the caller.
				Logging.LogException(ex, "The listPartType string value = '" + operationStr + "' does not resolve into a valid listPartType enum value");
				operation = SPOperation.Unknown;
			}

			return operation;
		}

		/// <summary>
		/// A null exception, or one that matches neither test, maps to Unknown. The SPCode check
		/// runs first, so it wins when both tests would match.
		/// </summary>
		internal static CommandErrors.ErrorCode SpErrorToCommandError(O365Comm.REST.SPException spException)
		{
			CommandErrors.ErrorCode errorCode = ErrorCode.Unknown;
			if (spException != null)
			{
				if (spException.SPCode == -2130575163) // This happens when updating an item that is in the Assigned To column of 2 SP groups or two persons
				{
					errorCode = ErrorCode.ListDataValidationException;
				}
				else if (spException.IsInvalidClientQueryException)
				{
					errorCode = ErrorCode.InvalidClientQueryException;
				}
			}

			return errorCode;
		}

	}
}
