using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    /// <summary>
    /// Builds resilience policies that handle exceptions.
    /// </summary>
    public class PolicyBuilder
    {
        /// <summary>
        /// An exception is handled when any one of these predicates matches it.
        /// </summary>
        private IList<Func<Exception, bool>> m_exceptionPredicates = new List<Func<Exception, bool>>();

        internal PolicyBuilder(Func<Exception, bool> exceptionPredicate)
        {
            // Every builder starts with the predicate from Policy.Handle.
            Or(exceptionPredicate);
        }

        /// <summary>
        /// Specifies an additional type of exceptions the requested execution resilience strategy should handle.
        /// </summary>
        /// <param name="exceptionPredicate">A predicate that filters the exceptions to handle.</param>
        /// <returns>The same PolicyBuilder instance configured with the additional exception predicate.</returns>
        public PolicyBuilder Or(Func<Exception, bool> exceptionPredicate)
        {
            m_exceptionPredicates.Add(exceptionPredicate);
            return this;
        }

        /// <summary>
        /// Builds a RetryPolicy that performs a maximum number of retries.
        /// </summary>
        /// <param name="retryCount">The maximum number of retries to perform.</param>
        /// <returns>The requested RetryPolicy.</returns>
        public RetryPolicy WaitAndRetry(int retryCount = 1)
        {
            // Retries at once with no wait between attempts.
            return WaitAndRetry(retryCount, attempt => TimeSpan.Zero);
        }

        /// <summary>
	    /// Builds a RetryPolicy that performs a maximum number of retries, waiting for the given duration after each try.
	    /// </summary>
	    /// <param name="retryCount">The maximum number of retries to perform.</param>
        /// <param name="sleepDurationProvider">A delegate that returns the amount of time to wait before attempt, given the attempt index.</param>
        /// <returns>The requested RetryPolicy.</returns>
        public RetryPolicy WaitAndRetry(int retryCount, Func<int, TimeSpan> sleepDurationProvider)
        {
            // Attempt indexes start at 1, so a retryCount of 3 asks the provider for attempts 1, 2
            // and 3; zero or negative counts give no retries, and Range throws for negative
            // counts.
            var sleepDurations = Enumerable.Range(1, retryCount).Select(sleepDurationProvider);

            // The sequence is lazy, so the provider runs only when the durations are read.
            return WaitAndRetry(sleepDurations);
        }

        /// <summary>
        /// Builds a RetryPolicy that performs waits for a given number of retries, waiting for the given durations after each try.
        /// </summary>
        /// <param name="sleepDurations">The durations to wait before each retry.</param>
        /// <returns>The requested RetryPolicy.</returns>
        public RetryPolicy WaitAndRetry(IEnumerable<TimeSpan> sleepDurations)
        {
            // The policy gets the builder's own predicate list, so any Or added afterwards also
            // affects policies already built.
            return new RetryPolicy(m_exceptionPredicates, sleepDurations);
        }
    }
}
