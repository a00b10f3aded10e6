using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace MMSharePointConnector.Commands
{
	/// <summary>
	/// An implementation of a queue of commands for SharePoint operations
	/// </summary>
	public abstract class SPCommandQueue : SPCommand
	{
		#region Fields

		protected Dictionary<string, ISPCommand> _commands = new Dictionary<string, ISPCommand>();

		protected List<string> m_unfinishedCommand = new List<string>();
		protected int _currentOperationIndex = -1;
		protected string _commandTitle = string.Empty;
		protected bool _disposeOnSerialEndExecution = true;
        protected bool _childrenExecuting = false;
        protected bool _endOnChildCancel = true;
        protected bool _allCommandsExecuted = false;
        protected bool _serialExecution = false;
        protected bool _endOnChildError = false;

		#endregion

        /// <summary>
        /// Attached by the client, will be called as soon as the execution for any command has started.
        /// </summary>
		public event ChildCommandStartedEventHandler ChildCommandStarted;


        /// <summary>
        /// Attached by the client, will be called as soon as the execution for any command is finished.
        /// </summary>
        public event ChildCommandFinishedEventHandler ChildCommandFinished;


        /// <summary>
        /// Default ctor
        /// </summary>
        public SPCommandQueue()
		{
           
		}

		public SPCommandQueue(string reporterKeyPath, ref CommandErrors errors)
			: base(reporterKeyPath, ref errors)
		{
		}


		#region destructor and dispose

		/// <summary>
		/// Dtor (especially to guarantee disposal of the async command)
		/// </summary>
		~SPCommandQueue()
		{
			// The finalizer calls Dispose, and dispose suppresses finalization, so a command that
			// was already disposed is not finalized again.
			Dispose();
		}

        #region IDisposable Members

        /// <summary>
        /// release unmanaged ressources
        /// </summary>
        protected override void dispose()
        {
            try
            {
                base.dispose();

                if (_commands != null)
                {
                    // Keys are copied first because Dispose on a child can trigger handlers that
                    // remove entries, and changing the dictionary while enumerating it throws.
                    var commandKeys = new List<string>( _commands.Keys);
                    foreach (var commandKey in commandKeys)
                    {
                        try
                        {
                            _commands[commandKey].Dispose();
                        }
						catch (KeyNotFoundException)
						{
							 // ignore command
						}
                    }
                    
                    // Set to null after disposal; CommandCount and cancelAllSubOperations check
                    // for null, while the other members assume the collection is still present.
                    _commands = null;
                }
            }
            finally
            {
                GC.SuppressFinalize(this);
            }
        }

        #endregion
       
		#endregion

		#region Concrete class implementation

		public bool SerialExecution
		{
			get
			{
				return _serialExecution;
			}
			set
			{
				_serialExecution = value;
			}
		}

		public int CommandCount
		{
			get { return (_commands == null ? 0 : _commands.Count); }
		}


		public bool ContainsKey(string key)
		{
			return _commands.ContainsKey(key);
		}


		protected bool executeSubCommand(ISPCommand command)
		{
            if (IsCancellationRequested)
            {
                checkForEndExecution();
                return false;
            }

			bool result = true;
			try
			{
                reportDetailsMsg("executeSubCommand with command object.  Incrementing unfinished count and callin Execure.");
                // The key is recorded as unfinished before Execute, because a child can finish
                // synchronously inside Execute and its finished handler removes this key; adding
                // afterwards would leave a stale entry that blocks the end.
                m_unfinishedCommand.Add(command.Key);
				result = command.Execute();
                fireChildCommandStarted(command as SPCommand);
			}
			catch (Exception ex)
			{
				result = false;
				reportMessage("CommandQueue Error executing sub command. " + ex.Message);
				endExecution(CommandResult.Failed);
			}

			return result;
		}


		protected void checkForEndExecution()
		{
			if (FatalError)
			{
				endExecution(CommandResult.Failed);
				return;
			}

			if (_serialExecution)
			{
                reportDetailsMsg(string.Format("m_unfinishedCommand.Count={0}_commands.Count={1}", m_unfinishedCommand.Count, _commands.Count));
				// In serial mode, the queue ends when nothing is in flight or the collection is
				// empty; with disposal on serial end, finished commands are removed, so an empty
				// collection means every command ran.
				if ((m_unfinishedCommand.Count == 0) || (_commands.Count == 0))
				{
					if ((Errors != null) && (Errors.Count > 0))
					{
						endExecution(CommandResult.Failed);
						return;
					}

                    // Reports Cancelled rather than Successful when the queue itself or any child
                    // was cancelled; recorded errors take precedence and end as Failed above.
                    CommandResult result = _result == CommandResult.Cancelled || _commands.Any(kvp => kvp.Value.Cancelled)? CommandResult.Cancelled : CommandResult.Successful;

					endExecution(result);
					return;
				}

			}
            else
            {
                // -------------------
                // PARALLEL execution
                // -------------------

                if ((m_unfinishedCommand.Count == 0) && !_allCommandsExecuted && _commands.Count != 0)
                {
                    reportMessage("m_unfinishedCommand.Count is 0, but _allCommandsExecuted is false.", ReporterMessageType.Warning);
                }

                // Parallel mode ends only once every started command has finished and executeAll
                // has gone through the whole collection, so a child finishing while others are
                // still being started does not end the queue early.
                if (m_unfinishedCommand.Count == 0)
	            {
					if (_allCommandsExecuted || _commands.Count == 0)
					{
						if ((Errors != null) && (Errors.Count > 0))
						{
							endExecution(CommandResult.Failed);
							return;
						}

                        CommandResult result = _result == CommandResult.Cancelled || _commands.Any(kvp => kvp.Value.Cancelled) ? CommandResult.Cancelled : CommandResult.Successful;
                        
                        endExecution(result);
					}
				}
            }
		}


		protected override void endExecution(CommandResult result)
		{
            // While the async part is still running, only the result is recorded; the real end
            // happens later from EndAsyncExecution, which calls checkForEndExecution again once
            // IsAsyncExecutionFinished holds.
            if (!IsAsyncExecutionFinished)
            {
                _result = result;
            }
            else
            {
                _childrenExecuting = false;
                base.endExecution(result);
            }
        }

        protected override void EndAsyncExecution(Task<bool> task)
        {
            // Keeps a non-successful result already recorded (for example a child failure or
            // cancel); only when it is still Successful does the task state decide: cancelled task
            // gives Cancelled, a fault or a false result gives Failed.
            CommandResult result = _result != CommandResult.Successful ? _result : task.IsCanceled ? CommandResult.Cancelled : task.IsFaulted || !task.Result? CommandResult.Failed : CommandResult.Successful;
            
            _result = result;
            checkForEndExecution();
        }

        /// <summary>
		/// overridable to track successful completion of the command. The base 
		/// implementation does nothing. May be overridden by concrete classes.
		/// </summary>
		/// <param name="key">unique key identifying the command</param>
		protected virtual void childCommandCompleted(string key)
		{
		}


		protected void resetCommands()
		{
			_commands = new Dictionary<string, ISPCommand>();
		}

		
		protected override bool cancelOperation()
		{
			reportDetailsMsg("CommandQueue cancelOperation.  Cancelling all suboperations");
            // Signals the shared token before cancelling children, so pending async work sees the
            // cancellation as early as possible.
            m_cancellationTokenSource?.Cancel();
			bool result = cancelSubCommands();
			// Every cancel step runs even if an earlier one failed; the result is true only when
			// all of them succeed.
			result = cancelAllSubOperations() && result;
			result = base.cancelOperation() && result;
			return result;
		}


		/// <summary>
		/// Add a command to the command queue. The default internal implementation is to add it to a Dictionary<string, SPCommand>, and takes care of letting the base pointer know that
		/// its child command has completed, when this is called from the ExecutionFinished event. Derived operation classes may override this to add comands to its own internal collections.
		/// </summary>
		/// <param name="aSyncCommand"> comand to be added</param>
		/// <returns></returns>
		protected virtual bool addToCommandQueue(ISPCommand aSyncCommand)
		{
			bool result = false;
            reportDetailsMsg("In addToCommandQueue.");
            if (!IsCancellationRequested)
            {
                if (!_commands.ContainsKey(aSyncCommand.Key))
                {
                    // Subscribes before adding, so a command is never in the queue without its
                    // finished handler; duplicate keys or a cancelled queue dispose the incoming
                    // command, making the caller's reference unusable.
                    aSyncCommand.ExecutionFinished += OnChildCommandExecutionFinished;
                    _commands.Add(aSyncCommand.Key, aSyncCommand);
                    result = true;

                    reportMessage("CREATION: " + aSyncCommand.Key + " not part of command collection.  Successfully added.");
                }
                else
                {
                    reportMessage("CREATION: Cannot add " + aSyncCommand.Key + " a command with that key already exists.");
                    aSyncCommand.Dispose();
                }
            }
            else
            {
                reportMessage("CREATION: Cannot add " + aSyncCommand.Key + ", the command queue is canceled.");
                aSyncCommand.Dispose();
            }

			return result;
		}


		/// <summary>
		/// Execute all sub-commands in the concrete SPCommandQueue class, either serial or parallel, depending on implementation needs.
		/// </summary>
		protected void executeQueueCommands()
		{
			if (_serialExecution)
			{
				reportDetailsMsg("Executing sub commands.  _serialExecution is true.");
				if (!_childrenExecuting)
				{
					startSerialExecution();
				}
				else
				{
					reportMessage("_childrenExecuting is true. No need to start sub command execution.");
				}
			}
			else
			{
				reportDetailsMsg("Executing sub commands.  _serialExecution is false.");
				executeAll();
			}
		}


        protected void startSerialExecution()
        {
            _currentOperationIndex = -1;

            if (_commands.Count > 0)
		    {
                reportDetailsMsg("startSerialExecution.  _commands.Count > 0");
                
                _childrenExecuting = true;
                executeNext();
            }
            else
            {
                reportDetailsMsg("startSerialExecution.  _commands.Count <= 0.  Calling checkForEndExecution");
                checkForEndExecution();
            }
        }


        protected void executeAll()
		{
            if (_commands.Count > 0)
			{
                reportDetailsMsg("executeAll.  _commands.Count > 0");

                // A copy of the values is iterated because a child that finishes synchronously can
                // be disposed and removed from _commands during the loop.
                _commands.Values.ToList().ForEach(command => executeSubCommand(command));
                // Set only after every command has been started, so checkForEndExecution from
                // early finishers cannot end the parallel run.
                _allCommandsExecuted = true;
            }
			else
			{
                _allCommandsExecuted = true;
                reportDetailsMsg("executeAll.  No commands to execute.  Calling endExecution.");

                endExecution(CommandResult.Successful);
			}
		}


		protected string getNextCommandKey()
		{
			// get the key of the next available command if any
			string commandKey = string.Empty;
			if (_disposeOnSerialEndExecution)
			{
				if (_commands.Count > 0)
				{
					// With disposal on serial end, each finished command is removed, so the first
					// remaining entry is always the next one to run and the index is not used.
					commandKey = _commands.ElementAt(0).Key;
				}
			}
			else
			{
				// Without disposal, commands stay in the dictionary and are walked by position;
				// the index starts at -1, so the first call reads entry 0.
				_currentOperationIndex++;
				if (_commands.Count > _currentOperationIndex)
				{
					commandKey = _commands.ElementAt(_currentOperationIndex).Key;
				}
			}

			return commandKey;
		}


		protected virtual void executeNext()
		{
            if (IsCancellationRequested)
            {
                checkForEndExecution();
                return;
            }

            reportDetailsMsg(string.Format("executeNext: _commands.Count = {0}, _disposeOnSerialEndExecution= {1}", _commands.Count, _disposeOnSerialEndExecution));

            ISPCommand thisCommand;


            // Skips commands whose Result is no longer Unknown, meaning they have already run,
            // until an unrun command is found or no keys remain (an empty key ends the loop with
            // null).
            do
            {
                thisCommand = null;
                string commandKey = getNextCommandKey();
                reportDetailsMsg("executeNext: nextCmdKey = " + commandKey);
                if (!Utils.IsBlank(commandKey))
                {
					try
					{
                    	thisCommand = _commands[commandKey];
					}
					catch (KeyNotFoundException)
					{
						// then ignore
					}
                }
            }
            while (thisCommand != null && thisCommand.Result != CommandResult.Unknown);

            if (thisCommand != null)
            {
                executeSubCommand(thisCommand);
            }
            else
            {
                reportDetailsMsg("executeNext: No Command to execute. Checking for endExecution.");
                checkForEndExecution();
            }
		}
		

		protected virtual void removeCommand(string commandKey)
		{
			if (_commands.ContainsKey(commandKey))
			{
				_commands.Remove(commandKey);
			}
		}

		#region private methods

		private bool cancelAllSubOperations()
		{
			reportDetailsMsg("cancelAllSubOperations");
			bool result = true;

			try
			{
				if (_commands != null)
				{
					var keys = new List<String>(_commands.Keys);

					reportMessage(string.Format("cancelAllSubOperations: key count is {0}", keys.Count));
				
					foreach (var key in keys)
					{
						try
						{
							if (!_commands[key].Cancel())
							{
								result = false;
							}
						}
						catch (KeyNotFoundException)
						{
							// then ignore
						}
					}
				}
			}
			catch (Exception ex)
			{
				handleError(CommandErrors.SPOperation.CancelCommand, CommandErrors.ErrorCode.Unknown, ex.Message, _spContext,null, true);
				result = false;
			}
			finally
			{
				// Marks the queue cancelled even when cancelling a child throws.
				_cancelled = true;
			}

			return result;
		}
		

		/// <summary>
		/// Upon final completion of any child commands, we need to do three things depending on the outcome of the command and any rule sets this class needs to follow,
		/// namely:
		/// 
		/// 1. Determine if we need to end the execution of all child commands
		/// 2. If we're not ending execution of the command queue, determine if we should continue executing the next command in the queue, if we are executing in serial mode.
		/// 3. If we're not ending execution of the command queue, report how many child commands are left to execute
		/// </summary>
		/// <param name="Sender"></param>
		private void OnChildCommandExecutionFinished(object Sender)
		{
			try
			{
				reportDetailsMsg("ExecutionFinished");

				ISPCommand command = Sender as ISPCommand;
				// Unsubscribes first so that a second finished event from the same child is not
				// handled again.
				command.ExecutionFinished -= OnChildCommandExecutionFinished;
                fireChildCommandFinished(command as SPCommand);

				reportDetailsMsg("ExecutionFinished:  Calling childCommandCompleted");

				childCommandCompleted(command.Key);

				// Removed only after childCommandCompleted, so overrides still see the key as
				// unfinished while they run.
				m_unfinishedCommand.Remove(command.Key);

				if (command.Cancelled)
				{
					reportDetailsMsg("ExecutionFinished:  command was cancelled and endOnChildCancelled = true.  Ending execution.");

					checkForCommandDisposal(command);

					// ------------------------
					//  Cancel the whole thing
					// ------------------------
                    if (_endOnChildCancel && !IsCancellationRequested)
                    {
                        Cancel();
                    }
				}
				else if (!command.Success)
				{
					reportMessage("ExecutionFinished:  command not successful,  _endOnChildError is true.  Ending execution.");

					checkForCommandDisposal(command);

					// ------------------------
					//  Cancel the whole thing
					// ------------------------
					if (_endOnChildError && !IsCancellationRequested)
					{
						Cancel();
					}
				}
				else
				{
					reportDetailsMsg(string.Format("ExecutionFinished: command.Success = {0}, _fatalError = {1}, _serialExecution = {2},", command.Success, _fatalError, _serialExecution) +
                                                   string.Format(" UnfinishedCommandCount = {0}", m_unfinishedCommand.Count));

					checkForCommandDisposal(command);
				}

				// In serial mode the next command is started from this handler, which chains
				// execution one child at a time; a fatal error goes straight to the end check
				// instead.
				if (_serialExecution)
				{
					if (!_fatalError)
					{
						executeNext();
					}
					else
					{
						checkForEndExecution();
					}
				}
				else
				{
					checkForEndExecution();
				}
			}
			catch (Exception ex)
			{
				handleError(CommandErrors.ErrorCode.Unknown, ex.Message);
			}
		}


        private void fireChildCommandStarted(SPCommand commandStarted)
        {
            reportDetailsMsg("raising ChildCommandStarted event.");
            if (ChildCommandStarted != null)
            {
                ChildCommandStarted(this, commandStarted);
            }
        }


        private void fireChildCommandFinished(SPCommand commandCompleted)
        {
            reportDetailsMsg("raising ChildCommandFinished event.");
            if (ChildCommandFinished != null)
            {
                ChildCommandFinished(this, commandCompleted);
            }
        }


		private void checkForCommandDisposal(ISPCommand command)
		{
			// Disposal and removal only happen in serial mode with _disposeOnSerialEndExecution;
			// getNextCommandKey relies on this removal to move forward.
			if (_serialExecution && _disposeOnSerialEndExecution)
			{
				reportDetailsMsg("checkForCommandDisposal: Disposing command " + command.Key);

				command.Dispose();

				reportDetailsMsg("checkForCommandDisposal: Removing command " + command.Key);
				removeCommand(command.Key);
			}
		}

		#endregion
		#endregion
	}
}
