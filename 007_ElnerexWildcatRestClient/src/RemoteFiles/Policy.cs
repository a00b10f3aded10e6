using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    /// <summary>
    /// Base class containing all static methods to build resilience policies.
    /// </summary>
    public class Policy
    {
        /// <summary>
        /// Builds a PolicyBuilder that handles exceptions.
        /// </summary>
        /// <typeparam name="TException">Type of exceptions to handle by this policy.</typeparam>
        /// <param name="exceptionPredicate">A predicate that filters the exceptions to handle.</param>
        /// <returns>An object that can be used to configure and build a policy for the specified exception.</returns>
        public static PolicyBuilder Handle<TException>(Func<TException, bool> exceptionPredicate) where TException : Exception
        {
            // The predicate runs only for exceptions of type TException, so it receives the typed
            // exception.
            return new PolicyBuilder(ex => (ex is TException texception) && exceptionPredicate(texception));
        }

        /// <summary>
        /// Builds a PolicyBuilder that handles exceptions.
        /// </summary>
        /// <typeparam name="TException">Type of exceptions to handle by this policy.</typeparam>
        /// <returns>An object that can be used to configure and build a policy for the specified exception.</returns>
        public static PolicyBuilder Handle<TException>() where TException : Exception
        {
            // Matches TException and any type derived from it.
            return new PolicyBuilder(ex => ex is TException);
        }
    }
}
