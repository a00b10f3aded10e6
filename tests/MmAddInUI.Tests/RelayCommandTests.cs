/*
 * Checks RelayCommand without a WPF dispatcher. The tests cover whether it can run again while
 * already running, whether IsExecuting clears after a throwing action, and how an action that
 * returns a task keeps it executing until that task ends, even when the task faults.
 */
using System;
using System.Threading.Tasks;
using Elnerex.UI.WPF.Commands;
using Xunit;

namespace MmAddInUI.Tests
{
	/// <summary>
	/// RelayCommand's own rules; they need no WPF dispatcher (the requery it raises after an
	/// asynchronous run needs PresentationCore, which Mono does not have).
	/// </summary>
	public class RelayCommandTests
	{
		[Fact]
		public void CannotExecuteWhileRunningUnlessMultiExecutionIsAllowed()
		{
			bool? canWhileRunning = null;
			RelayCommand command = null;
			// The action refers to the command itself, so the variable is declared null first; the
			// action records CanExecute mid-run, and the predicate allows only positive ints.
			command = new RelayCommand(p => canWhileRunning = command.CanExecute(p), p => (int)p > 0);

			command.Execute(1);
			Assert.False(canWhileRunning);
			Assert.False(command.IsExecuting);
			Assert.True(command.CanExecute(1));
			Assert.False(command.CanExecute(0));

			command.AllowMultiExecution = true;
			command.Execute(1);
			Assert.True(canWhileRunning);
		}

		[Fact]
		public void AFailedRunDoesNotLeaveTheCommandExecuting()
		{
			var command = new RelayCommand((Action<object>)(p => throw new InvalidOperationException()));
			Assert.Throws<InvalidOperationException>(() => command.Execute(null));
			Assert.False(command.IsExecuting);
			Assert.True(command.CanExecute(null));
		}

		[Fact]
		public async Task AnAsyncRunKeepsTheCommandExecutingUntilItsTaskEnds()
		{
			var work = new TaskCompletionSource<bool>();
			var command = new RelayCommand(p => work.Task);

			command.Execute(null);
			Assert.True(command.IsExecuting);
			Assert.False(command.CanExecute(null));

			// A faulted task still ends the run; the loop polls for up to 100 × 20 ms = 2 s before
			// the final check.
			work.SetException(new InvalidOperationException());
			for (int i = 0; i < 100 && command.IsExecuting; i++)
				await Task.Delay(20);
			Assert.False(command.IsExecuting);
		}
	}
}
