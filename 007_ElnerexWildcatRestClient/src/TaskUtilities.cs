/*
 * Creates tasks that are already finished: completed with a value, canceled, or faulted. Code
 * paths that must return a Task can use them without doing any asynchronous work.
 */
using System;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    internal static class TaskUtilities
    {
        public static Task<T> CreateTaskFromObject<T>(T obj)
        {
            TaskCompletionSource<T> tcs = new TaskCompletionSource<T>();
            tcs.SetResult(obj);
            return tcs.Task;
        }

        public static Task<object> CreateCanceledTask()
        {
            TaskCompletionSource<object> tcs = new TaskCompletionSource<object>();
            tcs.SetCanceled();
            return tcs.Task;
        }

        public static Task<T> CreateTaskFromException<T>(Exception ex, bool handle = true)
        {
            TaskCompletionSource<T> tcs = new TaskCompletionSource<T>();
            tcs.SetException(ex);
            if (handle)
            {
                // Reading Exception and handling every inner exception marks the fault as
                // observed, so it never reaches TaskScheduler.UnobservedTaskException; awaiting
                // the task still throws.
                tcs.Task.Exception.Handle(_ => { return true; });
            }

            return tcs.Task;
        }
    }
}
