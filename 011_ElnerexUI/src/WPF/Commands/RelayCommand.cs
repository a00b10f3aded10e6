using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.UI.WPF.Commands
{
    /// <summary>
    /// A command whose sole purpose is to relay its functionality to other
    /// objects by invoking delegates. 
    /// </summary>
    public class RelayCommand : ICommand
    {
        #region Fields

        /// <summary>
        /// Exactly one of m_execute and m_executeAsync is set, depending on the constructor used.
        /// Execute takes the synchronous path whenever m_execute is non-null.
        /// </summary>
        readonly Action<object> m_execute;
        readonly Func<object, Task> m_executeAsync;
        readonly Func<object, bool> m_canExecute;
        /// <summary>
        /// This is the number of executions still running. IsExecuting and CanExecute read it.
        /// </summary>
        uint m_executeCount = 0;

        #endregion // Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of <see cref="RelayCommand"/>.
        /// </summary>
        /// <param name="execute">The execution logic.</param>
        /// <param name="canExecute">The execution status logic.</param>
        public RelayCommand(Action<object> execute, Func<object, bool> canExecute = null)
        {
            m_execute = execute;
            m_canExecute = canExecute;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="RelayCommand"/>.
        /// </summary>
        /// <param name="executeAsync">The execution logic.</param>
        /// <param name="canExecute">The execution status logic.</param>
        public RelayCommand(Func<object, Task> executeAsync, Func<object, bool> canExecute = null)
        {
            m_executeAsync = executeAsync;
            m_canExecute = canExecute;
        }

        #endregion // Constructors

        #region ICommand

        /// <seealso cref="ICommand.CanExecuteChanged"/>
        public event EventHandler CanExecuteChanged
        {
            // Subscribers are attached to the global RequerySuggested event. Raising it therefore
            // re-queries every command, not only this one.
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        /// <summary>
        /// Determines whether the command is currently executing.
        /// </summary>
        public bool IsExecuting => m_executeCount != 0;
        /// <summary>
        /// Is set to true if multiple invocation of <see cref="Execute"/> should be allowed. Default is false.
        /// </summary>
        public bool AllowMultiExecution { get; set; }

        /// <summary>
        /// Raises the <inheritdoc cref="CanExecuteChanged" /> event.
        /// </summary>
        public void RaiseCanExecuteChanged()
        {
            RaiseCanExecuteChanged(this);
        }
        /// <summary>
        /// Raises the <see cref="CanExecuteChanged" /> event for all given commands.
        /// </summary>
        /// <param name="commands">Instances of <see cref="RelayCommand" />. Otherwise the method does nothing.</param>
        public static void RaiseCanExecuteChanged(params ICommand[] commands)
        {
            RaiseCanExecuteChanged(commands.AsEnumerable());
        }
        /// <summary>
        /// Raises the <see cref="CanExecuteChanged" /> event for all given commands.
        /// </summary>
        /// <param name="commands">Instances of <see cref="RelayCommand" />. Otherwise the method does nothing.</param>
        public static void RaiseCanExecuteChanged(IEnumerable<ICommand> commands)
        {
            // One matching command is enough, because the requery is global. A null list, or one
            // with no RelayCommand in it, does nothing.
            if (commands?.Any(c => c is RelayCommand) == true)
            {
                CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <seealso cref="ICommand.CanExecute"/>
        public bool CanExecute(object parameter)
        {
            // A missing canExecute delegate counts as true. While a run is in progress this
            // returns false unless AllowMultiExecution is set.
            return (AllowMultiExecution || !IsExecuting) && m_canExecute?.Invoke(parameter) != false;
        }

        /// <seealso cref="ICommand.Execute"/>
        public void Execute(object parameter)
        {
            if (m_execute != null)
            {
                // raii guard to let IsExecuting be reset in any case

                using (var g = new RAIIGuard(
                    () => { m_executeCount++; },
                    () => { m_executeCount--; }))
                {
                    m_execute(parameter);
                }
            }
            else
            {
                // The count rises before the task is started. The continuation lowers it whether
                // the task completes, faults or is cancelled.
                m_executeCount++;
                m_executeAsync(parameter).ContinueWith(t =>
                {
                    m_executeCount--;
                    // This requery lets bound controls re-enable once the asynchronous run ends.
                    RaiseCanExecuteChanged();
                }, SynchronizationContext.Current != null ? TaskScheduler.FromCurrentSynchronizationContext() : TaskScheduler.Current);
            }
        }

        #endregion // ICommand
    }
}
