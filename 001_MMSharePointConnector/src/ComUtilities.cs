using System;
using System.Runtime.InteropServices;
using MMSharePointConnector;

namespace Elnerex
{
    // One class with src/Elnerex/ComUtilities.cs (MMSharePointConnector.ComUtilities hid it).
    public static partial class ComUtilities
    {
        /// <summary>
        /// Releases the supplied com object.  
        /// Please note that com objects referenced by managed objects must be released
        /// by their reference instead of with ".GetType().InvokeMember("Release", ...)"
        /// </summary>
        /// <param name="reference">Reference to the com object.</param>
        /// <returns>The count of remaining references to the object</returns>
        public static int Release(this object reference)
        {
            int count = 0;
            try
            {
                // Non-COM and null references are skipped and report zero remaining references.
                if (reference != null && reference.GetType().IsCOMObject)
                {
                    // Decrements the runtime callable wrapper's count by one; the returned value
                    // is the wrapper's remaining count, and zero means the wrapper no longer holds
                    // the COM object.
                    count = Marshal.ReleaseComObject(reference);
                }
            }
            catch (Exception e)
            {
                // Failures are logged and swallowed, so callers get zero rather than an exception.
                Logging.LogException(e, "Error attempting to release com object.  " + e.Message);
            }

            return count;
        }

        public static void FinalRelease(object reference)
        {
            try
            {
                if (reference != null && reference.GetType().IsCOMObject)
                {
                    // Sets the wrapper's count straight to zero, releasing every reference at
                    // once.
                    Marshal.FinalReleaseComObject(reference);
                }
            }
            catch (Exception e)
            {
                Logging.LogException(e, "Error attempting to release com object.  " + e.Message);
            }
        }
    }
}
