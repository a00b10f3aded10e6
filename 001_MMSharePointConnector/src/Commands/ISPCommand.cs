/*
 * Declares the contract every SharePoint command follows. A command is started with Execute,
 * optionally under a wait cursor, and stopped with Cancel, optionally silently. It exposes its
 * state and outcome both as separate flags and as a CommandResult. Progress goes to a
 * NestedReporter under ReporterKeyPath and ReporterKey, and errors are gathered in Errors.
 */
using System;
using System.Windows.Forms;

using MMSharePointConnector.Data;

namespace MMSharePointConnector.Commands
{
    public delegate void ExecutionFinishedEventHandler(object Sender);

    public delegate void ExecutionStartedEventHandler(object Sender);

    public interface ISPCommand : IDisposable
    {
        event ExecutionFinishedEventHandler ExecutionFinished;

        bool Execute();

        bool Execute(bool useWaitCursor);

        bool Cancel();

        bool Cancel(bool silent);

        bool IsExecuting { get; }

        bool IsSilent { get; set; }

        bool FatalError { get; }

        bool Cancelled { get; }

        bool Failed { get; }

        bool Success { get; }

        string Key { get; set; }

        string ReporterKeyPath { get; set; }

        string ReporterKey { get; set; }

        CommandResult Result { get; }

        INestedActivityReporter NestedReporter { get; set; }

        CommandErrors Errors { get; set; }
    }
}
