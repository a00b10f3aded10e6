/*
 * Base class for cancellable commands that record errors, report progress to a nested activity
 * reporter and may run their work on a background task. A caller starts a run with Execute, which
 * goes through startExecution. Synchronous subclasses then call endExecution themselves.
 * Asynchronous ones start CommandExecutionAsync, and a continuation passes its outcome to
 * endExecution. endExecution runs the finish steps once per run: finishExecution, completion
 * reporting, ending open transactions and raising ExecutionFinished. Cancel and Dispose share one
 * cancellation token source and both pass on to registered sub commands; once that source is
 * cancelled or disposed the command will not start again.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using O365Comm.Connectors;
using MMSharePointConnector.Data;
using MMSharePointConnector.ErrorsAndReporting;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Properties;
using BaseConnector = O365Comm.Connectors.BaseConnector;

namespace MMSharePointConnector.Commands
{
    public abstract class SPCommand : ISPCommand, IDisposable
    {
        /// <summary>
        /// Upper bound in milliseconds for waiting on the worker task during Cancel and Dispose; a
        /// task that ignores the token delays those calls by at most one second and is then left
        /// running.
        /// </summary>
        private const int c_waitTaskTimeMs = 1000;

        /// <summary>
        /// These report whether any handler is subscribed to the matching event, not whether a run
        /// has started or finished.
        /// </summary>
        public bool HasExecutionStarted => ExecutionStarted != null;
        public bool HasExecutionFinished => ExecutionFinished != null;
        public event ExecutionStartedEventHandler ExecutionStarted;
        public event ExecutionFinishedEventHandler ExecutionFinished;

        /// <summary>
        /// Prefix put in front of each message this command adds, and of replaced text in updates.
        /// </summary>
        protected string _logCmdNamd = "SPCom";
        protected string _errorSummary = "";
        protected string _title = "";
        protected readonly string _keyDelimiter = ":";
        protected string _key = "";
        protected string _commandName = "";
        protected bool _cancelled;
        protected bool _fatalError;
        protected bool _isExecuting;
        protected bool _reportStartAndCompletion = true;
        /// <summary>
        /// Cloned into each recorded error; handleItemError writes item name and id into it, and
        /// those values stay set for later errors.
        /// </summary>
        protected SharePointContext _spContext = new SharePointContext();
        protected bool _useWaitCursor;
        protected bool _isSilent = true;
        /// <summary>
        /// Shares the list passed to the constructor; handleError creates a new one when it is
        /// null.
        /// </summary>
        protected CommandErrors _errors;
        /// <summary>
        /// Operation attached to errors raised through the handleError overloads that take no
        /// operation.
        /// </summary>
        protected CommandErrors.SPOperation _operation;
        /// <summary>
        /// Stays Unknown during a run until cancellation, an error or endExecution sets it;
        /// EndAsyncExecution keeps any value already set.
        /// </summary>
        protected CommandResult _result;
        /// <summary>
        /// Gates execution: once it is cancelled, or disposed and set to null,
        /// IsCancellationRequested is true and startExecution refuses to run.
        /// </summary>
        protected CancellationTokenSource       m_cancellationTokenSource = new CancellationTokenSource();
        /// <summary>
        /// Used as a concurrent set of child commands; the byte value is never read here. Cancel
        /// and Dispose of this command are passed on to each key.
        /// </summary>
        protected ConcurrentDictionary<SPCommand, byte>   _subCommands = new ConcurrentDictionary<SPCommand, byte>();
        /// <summary>
        /// Counts how many times each transaction was started through performTransaction and not
        /// yet ended; finishTransactions calls End that many times.
        /// </summary>
        private   ConcurrentDictionary<IMultiActionTransaction, int> _transactions = new ConcurrentDictionary<IMultiActionTransaction, int>();
        /// <summary>
        /// Set only by StartAsyncExecution; while it is null the command counts as synchronous and
        /// IsAsyncExecutionFinished is true.
        /// </summary>
        protected Task<bool>                    m_workerTask;
        protected bool                          m_asyncExecution;
        /// <summary>
        /// _fullReporterKey joins the parent path with this command's key. Ordinary messages use it
        /// as their parent so they nest under the command's own entry, while the start, creation
        /// and completion messages address that entry by parent path plus key.
        /// </summary>
        protected string                        _parentReporterKeyPath = "";
        protected string                        _reporterKey = "";
        protected string                        _fullReporterKey = "";
        /// <summary>
        /// Last key used by reportMessage, so the same entry can be updated later.
        /// </summary>
        protected string                        _currentReporterKey = "";
        protected INestedActivityReporter       _nestedReporter;
        protected SubReporter                   _twssSubReporter;

        /// <summary>
        /// Takes the reporter from the application context and reserves a fresh key for this
        /// command's entry. The errors argument is only read: the field shares the caller's list,
        /// but if it is null, a list handleError creates later is not visible through the caller's
        /// variable.
        /// </summary>
        public SPCommand(string parentReporterKey, ref CommandErrors errors)
        {
            _nestedReporter = MMAppContext.Instance.AddInReporter;
            _reporterKey = _nestedReporter.GetReporterKey();
            _parentReporterKeyPath = parentReporterKey;

            // Both callbacks of the sub reporter go to twssReportMessage, so its output appears
            // under this command's full key with a "TWSS: " prefix.
            _twssSubReporter = new SubReporter(twssReportMessage, twssReportMessage);
            calculateFullReporterKey();
            _errors = errors;
        }

        /// <summary>
        /// Leaves the reporter, sub reporter and errors unset; reporting is then skipped by the
        /// null reporter check, and errors get a list on first use.
        /// </summary>
        public SPCommand()
        {
        }

        /// <summary>
        /// Runs the same cleanup as Dispose when the object is collected without being disposed;
        /// dispose suppresses this finalizer once it has run.
        /// </summary>
        ~SPCommand()
        {
            Dispose();
        }

        /// <summary>
        /// Errors during cleanup are logged and never thrown to the caller.
        /// </summary>
        public void Dispose()
        {
            try
            {
                dispose();
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Error disposing command object.  " + e.Message);
            }
        }

        /// <summary>
        /// Cleanup order: child commands first, then open transactions are ended, then the worker
        /// is cancelled and waited on before the token source is released, and disconnectTwss runs
        /// last. Released fields are nulled and the child and transaction lists emptied, so a
        /// repeated call mostly finds nothing left to release.
        /// </summary>
        protected virtual void dispose()
        {
            try
            {
                disposeSubCommands();
                finishTransactions();

                // Details message, shown only when verbose logging is on.
                reportDetailsMsg("Disposing " + GetType() + ":  " + _key);

                if (_twssSubReporter != null)
                {
                    _twssSubReporter.Dispose();
                    _twssSubReporter = null;
                }

                if (m_workerTask != null)
                {
                    try
                    {
                        // Cancels before waiting, so a worker that checks the token can stop
                        // within the bounded wait.
                        if (!m_workerTask.IsCompleted)
                        {
                            m_cancellationTokenSource?.Cancel();
                            m_workerTask.Wait(c_waitTaskTimeMs);
                        }

                        // Disposing a task that has not completed throws; the empty catch absorbs
                        // that and any exception the wait rethrows, and the field is cleared
                        // regardless.
                        m_workerTask.Dispose();
                    }
                    catch 
                    {
                        // ignored
                    }
                    m_workerTask = null;
                }

                if (m_cancellationTokenSource != null)
                {
                    // After this, CancellationToken hands out an already cancelled token and
                    // IsCancellationRequested stays true.
                    m_cancellationTokenSource.Dispose();
                    m_cancellationTokenSource = null;
                }

                disconnectTwss();
            }
            catch (Exception)
            {
                // ignored
            }
            finally
            {
                // In finally so finalization is suppressed even when a step above throws.
                GC.SuppressFinalize(this);
            }
        }

        protected virtual void disposeSubCommands()
        {
            // Iterates over a copy of the keys, so removing entries inside the loop does not
            // affect the enumeration; each child is removed before disposal, and one failing child
            // does not stop the rest.
            foreach (SPCommand cmd in _subCommands.Keys.ToArray())
            {
                try
                {
                    _subCommands.TryRemove(cmd, out _);
                    cmd.Dispose();
                }
                catch
                {
                    // ignored
                }
            }
        }

        public CommandErrors Errors
        {
            get => _errors;
            set => _errors = value;
        }

        public string ErrorSummary => _errorSummary;

        public string Key
        {
            get => _key;
            set => _key = value;
        }

        /// <summary>
        /// Setting either key part recomputes the full key used as parent for this command's
        /// messages.
        /// </summary>
        public string ReporterKeyPath
        {
            get => _parentReporterKeyPath;
            set
            {
                _parentReporterKeyPath = value;
                calculateFullReporterKey();
            }
        }

        public string ReporterKey
        {
            get => _reporterKey;
            set
            {
                _reporterKey = value;
                calculateFullReporterKey();
            }
        }

        public bool IsSilent
        {
            get => _isSilent;
            set => _isSilent = value;
        }

        /// <summary>
        /// Also true when the recorded result is Cancelled, which cancelOperation and
        /// EndAsyncExecution can set without touching _cancelled.
        /// </summary>
        public bool Cancelled => _cancelled || _result == CommandResult.Cancelled;

        public bool Failed => _result == CommandResult.Failed;

        public bool IsExecuting => _isExecuting;

        public bool FatalError => _fatalError;

        public bool Success => _result == CommandResult.Successful;

        public CommandResult Result => _result;

        public INestedActivityReporter NestedReporter
        {
            get => _nestedReporter;
            set => _nestedReporter = value;
        }
        
        /// <summary>
        /// A disposed command, which has no token source, counts as cancelled.
        /// </summary>
        public bool IsCancellationRequested => m_cancellationTokenSource?.IsCancellationRequested ?? true;
        /// <summary>
        /// True when no worker task exists, so synchronous commands pass this check in endExecution
        /// and cancelOperation.
        /// </summary>
        public bool IsAsyncExecutionFinished => m_workerTask?.IsCompleted ?? true;
        /// <summary>
        /// After disposal returns a token that is already cancelled, so work that checks it stops
        /// at once.
        /// </summary>
        protected CancellationToken CancellationToken => m_cancellationTokenSource?.Token ?? new CancellationToken(true);
        protected            bool                  HasTransactions      => !_transactions.IsEmpty;

        public bool Execute()
        {
            return Execute(false);
        }
                
        /// <summary>
        /// The wait cursor is switched off in endExecution's finally block. An exception from
        /// startExecution is recorded through handleError, which ends the run as Failed, and false
        /// is returned.
        /// </summary>
        public bool Execute(bool useWaitCursor)
        {
            bool bSuccess = false;
            try
            {
                _useWaitCursor = useWaitCursor;
                if (_useWaitCursor)
                {
                    Application.UseWaitCursor = true;
                }

                bSuccess = startExecution();
            }
            catch (Exception e)
            {
                handleError(e.Message);
            }

            return bSuccess;
        }

        public bool Cancel()
        {
            return Cancel(false);
        }

        /// <summary>
        /// silent only changes how an exception from cancelOperation is reported: it is either
        /// logged, or recorded as a fatal Cancel error that ends the run as Failed. A false return
        /// from cancelOperation is reported as a warning.
        /// </summary>
        public bool Cancel(bool silent)
        {
            bool bSucccess = true;

            try
            {
                reportDetailsMsg("Cancel");

                if (!cancelOperation())
                {
                    reportMessage("Cancel: cancelOperation returned false for command with key " + Key,
                        ReporterMessageType.Warning);
                    bSucccess = false;
                }
                else
                {
                    reportDetailsMsg("Cancel: cancelOperation returned true;");
                }
            }
            catch (Exception e)
            {
                if (silent)
                {
                    Logging.LogException(e,
                        Utils.StringFormat(Resources.ErrMsg_CancelCommand, _commandName,
                            e.Message));
                }
                else
                {
                    handleError(CommandErrors.ErrorCode.Cancel, e.Message, null, true, true);
                }

                bSucccess = false;
            }

            return bSucccess;
        }

        /// <summary>
        /// A cancelled or disposed command never restarts; it is marked Cancelled instead. For a
        /// synchronous command this only marks the run as executing and returns true; the run ends
        /// only when endExecution is called, directly or through handleError.
        /// </summary>
        protected virtual bool startExecution()
        {
            if (IsCancellationRequested)
            {
                Logging.LogError("Trying to start " + _commandName + " command execution on already disposed or cancellad command.");
                _result = CommandResult.Cancelled;
                return false;
            }

            _result = CommandResult.Unknown;
            reportDetailsMsg("startExecution called.");
            // The started event and the start report come before _isExecuting is set, so handlers
            // still see IsExecuting false.
            fireExecutionStarted();

            if (_reportStartAndCompletion)
            {
                reportCommandStart();
            }

            _isExecuting = true;

            bool bSuccess = true;
            if (m_asyncExecution)
            {
                bSuccess = StartAsyncExecution();
            }

            return bSuccess;
        }

        /// <summary>
        /// Cancels the token, then the children, then waits up to one second for the worker. Wait
        /// rethrows a cancelled task's OperationCanceledException inside an AggregateException,
        /// which maps to Cancelled; other exceptions map to Failed. If the wait times out nothing
        /// is thrown, and the result is left for EndAsyncExecution. With no running worker, an
        /// Unknown result becomes Cancelled. endExecution is not called here.
        /// </summary>
        protected virtual bool cancelOperation()
        {
            bool result = true;
            reportDetailsMsg("cancelOperation called.");

            try
            {
                m_cancellationTokenSource?.Cancel();
                result = cancelSubCommands();

                if (!IsAsyncExecutionFinished)
                {
                    try
                    {
                        m_workerTask.Wait(c_waitTaskTimeMs);
                    }
                    catch (AggregateException ae)
                    {
                        if (ae.InnerException is OperationCanceledException)
                        {
                            _result = CommandResult.Cancelled;
                        }
                        else
                        {
                            _result = CommandResult.Failed;
                        }
                    }
                    catch (OperationCanceledException)
                    {
                        _result = CommandResult.Cancelled;
                    }
                    catch (Exception e)
                    {
                        reportMessage("Exception during canceling operation. " + e.Message);
                        _result = CommandResult.Failed;
                        result  = false;
                    }
                }
                else if (_result == CommandResult.Unknown)
                {
                    _result = CommandResult.Cancelled;
                }
            }
            catch (Exception e)
            {
                reportMessage("Exception during canceling operation. " + e.Message);
                _result = CommandResult.Failed;
                result  = false;
            }

            return result;
        }

        protected virtual bool cancelSubCommands()
        {
            // &= keeps trying every child after one fails; the result is true only if all children
            // report success.
            bool cancelled = true;

            foreach( SPCommand cmd in _subCommands.Keys.ToArray() )
            {
                try
                {
                    cancelled &= cmd.Cancel();
                }
                catch
                {
                    cancelled = false;
                }
            }

            return cancelled;
        }

        /// <summary>
        /// While the worker is still running, for example when handleError is called from inside
        /// CommandExecutionAsync, only the result is stored. The continuation calls back here once
        /// the task completes and passes that stored result on. The _isExecuting flag makes the
        /// finish steps run once per run, so a second call does nothing apart from the cursor
        /// reset.
        /// </summary>
        protected virtual void endExecution(CommandResult result)
        {
            try
            {
                if (!IsAsyncExecutionFinished)
                {
                    _result = result;
                    return;
                }

                reportDetailsMsg($"endExecution called. result is {result}");

                if (_isExecuting)
                {
                    _isExecuting = false;

                    _result    = result;
                    _cancelled = _result == CommandResult.Cancelled;

                    reportDetailsMsg("calling finishExecution");
                    // Finish order: subclass hook, completion report, ending transactions, then
                    // the finished event, so handlers run after transactions are closed.
                    finishExecution(_result);

                    if (_reportStartAndCompletion)
                    {
                        reportCommandCompletion(_result);
                    }
                                        
                    finishTransactions();
                    fireExecutionFinished();
                }
                else
                {
                    reportDetailsMsg("_isExecuting is false.  Nothing to end.");
                }
            }
            finally
            {
                // Runs even on the early return, so the cursor is cleared when an error ends an
                // asynchronous run before its task completes.
                if (_useWaitCursor)
                {
                    Application.UseWaitCursor = false;
                }
            }
        }

        protected void fireExecutionStarted()
        {
            reportDetailsMsg("calling fireExecutionStarted.");
            ExecutionStarted?.Invoke(this);
        }

        protected void fireExecutionFinished()
        {
            reportDetailsMsg("calling fireExecutionFinished.");
            ExecutionFinished?.Invoke(this);
        }

        /// <summary>
        /// Hook for subclasses, called once per run from endExecution before the completion report.
        /// </summary>
        protected virtual void finishExecution(CommandResult result)
        {
        }

        /// <summary>
        /// Hook called last in dispose.
        /// </summary>
        protected virtual void disconnectTwss()
        {
        }

        /// <summary>
        /// When a synchronization context is current, such as the WinForms UI thread, the
        /// continuation is queued back to it, so endExecution, the cursor change and
        /// ExecutionFinished run on that thread. Otherwise it runs on the default scheduler,
        /// attached to the parent task. The continuation runs whatever the worker's outcome,
        /// including faults and cancellation.
        /// </summary>
        protected virtual bool StartAsyncExecution()
        {
            m_asyncExecution = true;

            m_workerTask = CommandExecutionAsync();

            if (SynchronizationContext.Current != null)
                m_workerTask.ContinueWith(EndAsyncExecution, TaskScheduler.FromCurrentSynchronizationContext());
            else
                m_workerTask.ContinueWith(EndAsyncExecution, TaskContinuationOptions.AttachedToParent);

            return true;
        }

        protected virtual void EndAsyncExecution(Task<bool> task)
        {
            // A result already set by cancelOperation or handleError wins. Otherwise a cancelled
            // task gives Cancelled, a faulted task or a false result gives Failed, and only a true
            // result gives Successful. IsFaulted is checked first, so Result is never read on a
            // faulted task. Example: handleError with stopExecution inside the task stores Failed,
            // so the run ends Failed even if the task returns true.
            var result = _result != CommandResult.Unknown ? _result
                       : task.IsCanceled                  ? CommandResult.Cancelled
                       : task.IsFaulted || !task.Result   ? CommandResult.Failed
                       :                                    CommandResult.Successful;

            endExecution(result);
        }

        /// <summary>
        /// Default worker completes at once with true; subclasses override it to do their work.
        /// </summary>
        protected virtual Task<bool> CommandExecutionAsync()
        {
            return Task.FromResult(true);
        }

        private void addTransaction(IMultiActionTransaction transaction)
        {
            // The update lambda returns the previous count plus one; the first add stores 1.
            _transactions.AddOrUpdate(transaction, 1, (_, val) => val += 1);
        }

        /// <summary>
        /// Removes one use. Example: a count of 3 is taken out, drops to 2 and is put back. If
        /// another thread added the same transaction in between, AddOrUpdate sums the two counts
        /// instead of overwriting.
        /// </summary>
        private void removeTransaction(IMultiActionTransaction transaction)
        {
            if( _transactions.TryRemove(transaction, out var uses) )
            {
                if( --uses > 0 )
                {
                    uses = _transactions.AddOrUpdate(transaction, uses, (_, val) => val + uses);
                }
            }
        }

        /// <summary>
        /// The dictionary is swapped for an empty one atomically, so when endExecution and dispose
        /// both get here, only the caller that receives the old dictionary ends its entries. End is
        /// called once per recorded use, e.g. twice for a count of 2.
        /// </summary>
        private void finishTransactions()
        {
            if( _transactions.IsEmpty )
                return;

            foreach( var kvt in Interlocked.Exchange(ref _transactions, new ConcurrentDictionary<IMultiActionTransaction, int>()) )
            {
                for( var times = kvt.Value;  times > 0; times-- )
                {
                    kvt.Key.End();
                }
            }
        }

        /// <summary>
        /// Starts a transaction on the given map and keeps it open until the run ends or the
        /// command is disposed. The use is recorded before Start, and the finally removes it again
        /// when Start returns false or throws; an exception still propagates. Returns false without
        /// recording anything when no transaction could be created.
        /// </summary>
        private protected virtual bool performTransaction(string mapIdentifier, Elnerex.MindManager.Interop.ITransactionEvents_ExecuteEventHandler action, string caption)
        {
            var success     = false;
            var transaction = TransactionManager.Instance.CreateTransaction(mapIdentifier);

            if( transaction == null )
                return success;

            try
            {
                addTransaction(transaction);
                success = transaction.Start(action, caption);
            }
            finally
            {
                if( !success )
                    removeTransaction(transaction);
            }
            return success;
        }

        private void calculateFullReporterKey()
        {
            _fullReporterKey = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
        }

        /// <summary>
        /// All handleError overloads lead to the last one; this form records Unknown for both
        /// operation and code, while the string-only forms use the command's current operation.
        /// </summary>
        protected virtual void handleError(string details, SharePointContext spContext, bool stopExecution = true, bool isFatal = false)
        {
            handleError(CommandErrors.SPOperation.Unknown, CommandErrors.ErrorCode.Unknown, details, spContext, null,
                        stopExecution, isFatal);
        }

        protected virtual void handleError(string details)
        {
            handleError(_operation, CommandErrors.ErrorCode.Unknown, details, _spContext, null, true, false);
        }

        protected virtual void handleError(string details, bool stopExecution, bool isFatal)
        {
            handleError(_operation, CommandErrors.ErrorCode.Unknown, details, _spContext, null, stopExecution, isFatal);
        }

        /// <summary>
        /// The details come from SPUtils.GetTWSSErrorMessage for the given connector.
        /// </summary>
        protected virtual void handleError(BaseConnector TwssConnector, object[] errorData, bool stopExecution, bool isFatal)
        {
            string details = SPUtils.GetTWSSErrorMessage(TwssConnector);

            handleError(_operation, CommandErrors.ErrorCode.Unknown, details, _spContext, errorData, stopExecution, isFatal);
        }

        protected virtual void handleError(CommandErrors.ErrorCode error, string details, object[] errorData = null, bool stopExecution = true, bool isFatal = false)
        {
            handleError(_operation, error, details, _spContext, errorData, stopExecution, isFatal);
        }

        /// <summary>
        /// Records a clone of _spContext, so later edits to that context do not change stored
        /// errors. The error is logged and reported as silent, so no dialog appears here whatever
        /// IsSilent says. _fatalError takes this call's isFatal value. A stopping or fatal error
        /// ends the run as Failed; with stopExecution false, as from handleItemError, the command
        /// keeps running.
        /// </summary>
        protected virtual void handleError(CommandErrors.SPOperation operation, CommandErrors.ErrorCode error, string details, SharePointContext spContext = null, object[] errorData = null, bool stopExecution = true, bool isFatal = false)
        {
            SharePointContext spC = (SharePointContext)_spContext.Clone();
            CommandError      cmdError = new CommandError(operation, error, details, spC, errorData);

            if (_errors == null)
            {
                _errors = new CommandErrors();
            }

            _errors.Add(cmdError);
            Logging.Log(cmdError.ToLogString());
            reportError(cmdError, true);
            _fatalError = isFatal;

            if ((stopExecution) || (isFatal))
            {
                endExecution(CommandResult.Failed);
            }
        }

        /// <summary>
        /// Builds the failure text shown at completion; the error count is appended only when at
        /// least one error was recorded.
        /// </summary>
        private string createCommandErrorSummary()
        {
            string errorSummary = Utils.StringFormat(Resources.OperationSummary_Failed, _commandName);

            if ((_errors != null) && (_errors.Count > 0))
            {
                errorSummary += Utils.StringFormat(Resources.OperationErrorCount, _errors.Count.ToString());
            }

            return errorSummary;
        }

        /// <summary>
        /// A null item is recorded with an empty name and id.
        /// </summary>
        protected void handleItemError(Item spItem, string details)
        {
            if (spItem != null)
            {
                handleItemError(spItem.DisplayName, spItem.ID, details);
            }
            else
            {
                handleItemError("", "", details);
            }
        }

        /// <summary>
        /// Writes the item details into the shared context before recording; the error does not
        /// stop execution, and the values remain in _spContext for later errors.
        /// </summary>
        protected void handleItemError(string itemName, string itemID, string details)
        {
            _spContext.ItemID = itemID;
            _spContext.ItemName = itemName;
            handleError(details, _spContext, false, false);
        }

        /// <summary>
        /// The Starting entry is created under the parent path with this command's key and starts a
        /// timer; reportCommandCompletion later updates that same entry to stop it. The timestamp
        /// line goes into a separate entry under the full key.
        /// </summary>
        private void reportCommandStart()
        {
            reportMessage(_parentReporterKeyPath, _reporterKey,
                          _commandName + " | Started", ReporterMessageType.Starting, true);
			string beginningString = "Execution Started: ";
			DateTime n = DateTime.Now;
			n = n.ToLocalTime();
			reportMessage (beginningString + n.ToLongTimeString());
        }

        protected void reportError(string userMessage, string logOnlyInformation)
        {
            reportError(userMessage, logOnlyInformation, _isSilent);
        }

        /// <summary>
        /// userMessage goes to the reporter and becomes ErrorSummary; logOnlyInformation is written
        /// only to the log. A dialog is shown only when not silent.
        /// </summary>
        protected void reportError(string userMessage, string logOnlyInformation, bool isSilent)
        {
            if (!isSilent)
            {
                UIMessaging.ShowMsg(userMessage);
            }

            reportMessage(userMessage, ReporterMessageType.Error);
            _errorSummary = userMessage;
            Logging.LogError(userMessage + " " + logOnlyInformation);
        }

        protected void reportError(CommandError cmdError)
        {
            reportError(cmdError, _isSilent);
        }

        /// <summary>
        /// Not logged here because handleError logs the error before calling this.
        /// </summary>
        protected void reportError(CommandError cmdError, bool isSilent)
        {
            string userMessage = cmdError.ToString();

            if (!isSilent)
            {
                UIMessaging.ShowMsg(userMessage);
            }

            reportMessage(userMessage, ReporterMessageType.Error);
            _errorSummary = userMessage;
        }

        protected void reportCommandCreation()
        {
            reportMessage(_parentReporterKeyPath, _reporterKey,
                          _commandName + ": Created", ReporterMessageType.ObjectCreation, true);
			string beginningString = "Object Created: ";
			DateTime n = DateTime.Now;
			n = n.ToLocalTime();
			reportMessage (beginningString + n.ToLongTimeString());
        }

        /// <summary>
        /// Completion updates append to the entry made by reportCommandStart and end its timer. Any
        /// result other than Successful or Cancelled, including Unknown, is reported as an error
        /// together with the failure summary.
        /// </summary>
        protected void reportCommandCompletion(CommandResult result)
        {
            try
            {
                bool bEndTimed = true;
                bool bAppend = true;

				string endingString = "Execution Completed: ";
				DateTime n = DateTime.Now;
				n = n.ToLocalTime();
				reportMessage (endingString + n.ToLongTimeString());
                if (result == CommandResult.Successful)
                {
                    updateMessage(_parentReporterKeyPath, _reporterKey,
                                  " | Completed : Successful", ReporterMessageType.Completed, bEndTimed, bAppend);
                }
                else if (result == CommandResult.Cancelled)
                {
                    updateMessage(_parentReporterKeyPath, _reporterKey,
                                  " | Completed : Canceled", ReporterMessageType.Cancelled, bEndTimed, bAppend);
                }
                else
                {
                    reportMessage(createCommandErrorSummary(), ReporterMessageType.Error);
                    updateMessage(_parentReporterKeyPath, _reporterKey,
                                  " | Completed : Error", ReporterMessageType.Error, bEndTimed, bAppend);
                }
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Error reporting command completion.");
            }
        }

        /// <summary>
        /// Messages from the TWSS sub reporter nest under this command's full key as O365Commands
        /// entries, each under a fresh key.
        /// </summary>
        protected void twssReportMessage(string message)
        {
            message = "TWSS: " + message;
            reportMessage(_fullReporterKey,  "", message, ReporterMessageType.O365Commands, false);
        }

        /// <summary>
        /// Details messages pass only when verbose logging is on.
        /// </summary>
        protected void reportDetailsMsg(string message)
        {
            reportMessage(message, ReporterMessageType.Details);
        }

        protected void reportMessage(string message)
        {
            reportMessage(_fullReporterKey, "", message, ReporterMessageType.Standard, false);
        }

        protected void reportMessage(string message, ReporterMessageType messageType)
        {
            reportMessage(_fullReporterKey, "", message, messageType, false);
        }

        protected void reportMessage(string subKey, string message, bool startTimed )
        {
            reportMessage(_fullReporterKey, subKey, message, ReporterMessageType.Standard, startTimed);
        }

        /// <summary>
        /// A blank key is replaced with a fresh key from the reporter, so each such message becomes
        /// its own entry, and the key used is remembered in _currentReporterKey. Nothing is sent
        /// when the type is filtered out or there is no reporter, and any exception is swallowed.
        /// </summary>
        protected void reportMessage(string parentKey, string key, string message, ReporterMessageType messageType, bool startTimed)
        {
            try
            {
                if (shouldReportMessage(messageType) && _nestedReporter != null)
                {
                    if (Utils.IsBlank(key))
                    {
                        key = _nestedReporter.GetReporterKey();
                    }

                    _currentReporterKey = key;
                    _nestedReporter.AddMessage(parentKey, key, _logCmdNamd + ": " + message, messageType, startTimed);
                }
            }
            catch
            {
                // Don't worry about it.  Reporting shouldn't interfere with the rest of the app.
            }
        }

        protected void updateMessage(string subkey, string message, bool endTimed)
        {
            updateMessage(subkey, message, ReporterMessageType.Standard, endTimed, false);
        }

        protected void updateMessage(string subkey, string message, ReporterMessageType messageType, bool endTimed, bool append)
        {
            updateMessage(_fullReporterKey, subkey, message, messageType, endTimed, append);
        }

        /// <summary>
        /// An update needs the key of an existing entry, so a blank subkey does nothing. The
        /// command prefix is added only when replacing text; appended text goes on without it, so
        /// the prefix is not repeated in the middle of the entry.
        /// </summary>
        protected void updateMessage(string parentKey, string subkey, string message, ReporterMessageType messageType, bool endTimed, bool append)
        {
            try
            {
                if (shouldReportMessage(messageType) && _nestedReporter != null)
                {
                    if (Utils.IsBlank(subkey))
                    {
                        return;
                    }

                    if (!append)
                    {
                        message = _logCmdNamd + ": " + message;
                    }

                    _nestedReporter.UpdateMessage(parentKey, subkey, message, messageType, endTimed, append);
                }
            }
            catch
            {
                // Don't worry about it.  Reporting shouldn't interfere with the rest of the app.
            }
        }

        /// <summary>
        /// Only Details messages are filtered, and only when the LogVerbose setting is off; every
        /// other type always passes.
        /// </summary>
        private bool shouldReportMessage(ReporterMessageType type)
        {
            bool bShouldReport = true;

            if (type == ReporterMessageType.Details && !Settings.Default.LogVerbose)
            {
                bShouldReport = false;
            }

            return bShouldReport;
        }
    }
}
