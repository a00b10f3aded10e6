/*
 * Extends ISPCommand for commands bound to a map: they expose the map's identifier and can run an
 * action as a captioned map transaction.
 */
using System;
using System.Windows.Forms;

using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data; 

namespace MMSharePointConnector.Commands
{
    internal interface ISPMapCommand : ISPCommand, IDisposable
    {
        string MapIdentifier { get; }

        bool PerformMapTransaction(ITransactionEvents_ExecuteEventHandler action, string caption);
    }
}
