#region Using
using System;
using Elnerex.MindManager.Interop;
#endregion

namespace Elnerex
{
    /// <summary>
    /// This class provides a "using" syntax to make sure COM reference are properly released.
    /// </summary>
    /// <typeparam name="T">The type of COM reference.</typeparam>
    /// <example>
    /// using (ComObjectWrapper&lt;Document&gt; document = new ComObjectWrapper&lt;Document&gt;(rawRef))
    /// {
    ///   DoSomethingWithTheDocument(document);   // Use the document.
    /// }                                         // The document is automatically released here.
    /// </example>
    internal class ComObjectWrapper<T> : IDisposable where T : class
    {
        /// <summary>
        /// Becomes null after Dispose, which IsValid reports.
        /// </summary>
        T m_object;

        /// <summary>
        /// Creates a COM object wrapper that is automatically disposed at the end of a using statement.
        /// </summary>
        /// <param name="reference">The object to wrap.</param>
        /// <example>
        /// using (ComObjectWrapper&lt;Document&gt; document = new ComObjectWrapper&lt;Document&gt;(rawRef))
        /// {
        ///   // Use the document in here.
        /// }                            // The document is automatically released here.
        /// </example>
        internal ComObjectWrapper(T reference)
        {
            m_object = reference;
        }

        /// <summary>
        /// Gets the raw com object.
        /// </summary>
        public T Item
        {
            // Returns null after disposal; callers must check IsValid before using it.
            get { return m_object; }
        }

        /// <value>
        /// Checks if the wrapped object was disposed.
        /// </value>
        public bool IsValid
        {
            get { return m_object != null; }
        }

        /// <summary>
        /// Provides access to the wrapped object.
        /// </summary>
        /// <param name="wrapper">The wrapper of the COM object to get the raw reference from.</param>
        /// <returns></returns>
        public static explicit operator T(ComObjectWrapper<T> wrapper)
        {
            // Throws NullReferenceException when the wrapper itself is null.
            return wrapper.Item;
        }

        /// <summary>
        /// Releases the wrapped COM object and replaces it with null.
        /// For internal use only.
        /// </summary>
        /// <param name="disposing">True if called from Dispose() </param>
        protected virtual void Dispose(bool disposing)
        {
            // The whole release is guarded by the disposing flag and there is no finalizer, so the
            // COM object is released only when Dispose is actually called.
            if (disposing)
            {
                ComUtilities.Release(m_object);
                // Cleared so a second Dispose does not release the object again.
                m_object = null;
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Releases the wrapped COM object.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
        }
        #endregion
    }
}
