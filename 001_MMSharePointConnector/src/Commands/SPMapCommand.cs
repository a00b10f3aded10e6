/*
 * Binds a command to one map by its identifier, stored as an empty string when null, so that work
 * on that map can be run through the inherited performTransaction helper.
 */
using Elnerex.MindManager.Interop;
using MMSharePointConnector.MMHelpers;

namespace MMSharePointConnector.Commands
{
    class SPMapCommand : SPCommand, ISPMapCommand
    {
        //
        // Constructor
        //
        internal SPMapCommand(string mapIdentifier)
        {
            MapIdentifier = mapIdentifier ?? string.Empty;
        }

        //
        // Constructor
        //
        internal SPMapCommand(string mapIdentifier, string parentReporterKey, ref CommandErrors errors) : base(parentReporterKey, ref errors)
        {
            MapIdentifier = mapIdentifier ?? string.Empty;
        }

        public string MapIdentifier { get; protected set;}

        public bool PerformMapTransaction(ITransactionEvents_ExecuteEventHandler action, string caption)
        {
            // An empty identifier makes this return false without calling performTransaction, so
            // the action never runs.
            return !string.IsNullOrEmpty(MapIdentifier) && performTransaction(MapIdentifier, action, caption);
        }
    }
}
