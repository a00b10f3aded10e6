/*
 * Declares the OLE message filter COM interface so managed code can implement it. PreserveSig
 * makes each method return its raw int status instead of raising exceptions.
 */
using System;
using System.Runtime.InteropServices;

namespace MMSharePointConnector.Utilities
{
    [ComImport, Guid("00000016-0000-0000-C000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    interface IOleMessageFilter
    {

        [PreserveSig]
        int HandleInComingCall(
            int dwCallType,
            IntPtr hTaskCaller,
            int dwTickCount,
            IntPtr lpInterfaceInfo);

        /// <summary>
        /// Under the OLE contract, returning -1 cancels the rejected call. Values from 0 to 99
        /// retry at once, and larger values retry after that many milliseconds.
        /// </summary>
        [PreserveSig]
        int RetryRejectedCall(
            IntPtr hTaskCallee,
            int dwTickCount,
            int dwRejectType);

        [PreserveSig]
        int MessagePending(
            IntPtr hTaskCallee,
            int dwTickCount,
            int dwPendingType);
    }
}
