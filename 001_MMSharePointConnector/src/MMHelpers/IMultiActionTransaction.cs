/*
 * Declares a transaction that runs a captioned action on Start and is closed by End, which returns
 * an int.
 */
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.MMHelpers
{
    internal interface IMultiActionTransaction
    {

        bool Start(ITransactionEvents_ExecuteEventHandler action, string caption);
        
        int End(); 
    }
}
