/*
 * Declares callback shapes for reporting problems: a full error report with operation, code,
 * context, extra data and severity flags, a per-item error, and a plain message.
 */
using MMSharePointConnector.Data;
using O365Comm.Connectors;

namespace MMSharePointConnector.Commands
{
    public delegate void HandleErrorCallback(CommandErrors.SPOperation operation, CommandErrors.ErrorCode error, string details, SharePointContext spContext, object[] errorData, bool stopExecution, bool isFatal, bool showInModeless);

    public delegate void HandleItemErrorCallback(Item spItem, string details);

    public delegate void ReportMessageCallback(string message);
}
