using System;
using System.Runtime.InteropServices;

namespace MMSharePointConnector.Utilities
{
	/// <summary>
	/// This class implements an OleMessageFilter, a mechanism that handles incoming COM method requests 
	/// and concurrent COM method requests for COM clients.
	/// 
	/// WHY?
	/// The fact is that MAPI logs on right in your UI thread.
	/// When you make a call into an object that lives in a single-threaded apartment (e.g., calling an Outlook object from the UI thread), 
	/// COM makes a callback into Outlook to pump some messages on a regular basis.
	/// In a standable process that has a message loop, this just causes UI messages to get processed. 
	/// But in services that don't have a UI, this gives Outlook an opportunity to do stuff on the message queue of the client thread.  
	/// If a call is made back to the client, the client can get an RPC_E_CALL_REJECTED return value from its COM call,
	/// which means one of two thing: either it is busy processing a call of its own, or the call was made in the wrong context (e.g. a client under impersonation),
	/// which in this case means you
	/// 1) OR are implementing your own OleMessageFilter class that returns SERVERCALL_RETRYLATER for incoming call and 
	///	SERVERCALL_RETRYLATER for RetryRejectedCall
	///	2) OR you declare yourself single-threaded by calling CoInitialize(0)instead of 
	///	Thread.CurrentThread.CurrentApartmentStyle=MTA (which amounts to the same thing).
    ///
    ///
    /// Another great read to explain this: http://msdn.microsoft.com/en-us/library/ms228772.aspx
	/// </summary>
	public class MessageFilter : IOleMessageFilter
	{
		[DllImport("Ole32.dll")]
		private static extern int CoRegisterMessageFilter(IOleMessageFilter newFilter, out IOleMessageFilter oldFilter);

		/// <summary>
		/// Start the Ole message filter
		/// </summary>
		public static void Register()
		{
			MessageFilter filter = new MessageFilter();
			IOleMessageFilter oldOleMessageFilter = null;
			// Registered for the calling thread only; the previous filter is discarded rather than
			// restored on Revoke.
			MessageFilter.CoRegisterMessageFilter(filter, out oldOleMessageFilter);
		}

		/// <summary>
		/// Revoke the Ole Message Fiter.
		/// </summary>
		public static void Revoke()
		{
			IOleMessageFilter oldfilter = null;
			// Passing null removes whatever filter this thread has, whoever registered it.
			MessageFilter.CoRegisterMessageFilter(null, out oldfilter);  
		}
	
		// Implement the IOleMessageFilter interface. 

		#region "IOleMessageFilter members"

		/// <summary>
		/// Handles any incoming calls
		/// </summary>
		/// <param name="dwCallType"></param>
		/// <param name="hTaskCaller"></param>
		/// <param name="dwTickCount"></param>
		/// <param name="lpInterfaceInfo"></param>
		int IOleMessageFilter.HandleInComingCall(int dwCallType, IntPtr hTaskCaller, int dwTickCount, IntPtr lpInterfaceInfo)
		{
			// Every incoming call is accepted whatever the caller or call type.
			return (int) SERVERCALL.SERVERCALL_ISHANDLED;
		}

		/// <summary>
		/// Call to retry one or more previously rejected calls.
		/// </summary>
		/// <param name="hTaskCallee"></param>
		/// <param name="dwTickCount"></param>
		/// <param name="dwRejectType"></param>
		int IOleMessageFilter.RetryRejectedCall(IntPtr hTaskCallee, int dwTickCount, int dwRejectType)
		{
			// Only a busy rejection is retried, after 99 ms; a value from 0 to 99 tells COM to
			// retry at once, and -1 cancels the call.
			if (dwRejectType == (int) ORREJECT.REJECTED_BUSY)
			{
				return 99; // in milli seconds
			}
			// Retry the thread call immediately if return >=0 & <100
			return -1; // Too busy; cancel call
		}

		/// <summary>
		/// Call to indicate an action on the current task and to find out whether the task should be switched.
		/// </summary>
		/// <param name="hTaskCallee"></param>
		/// <param name="dwTickCount"></param>
		/// <param name="dwPendingType"></param>
		int IOleMessageFilter.MessagePending(IntPtr hTaskCallee, int dwTickCount, int dwPendingType)
		{
			// Lets default processing handle pending messages while the outgoing call waits.
			return (int) PENDINGMSG.PENDINGMSG_WAITDEFPROCESS ;
		}

		#endregion
	}

	#region "IOleMessageFilter Interface"

	/// <summary>
	/// The GUID is the COM IID of IOleMessageFilter; the method order below must match the native
	/// vtable.
	/// </summary>
	[ComImport, Guid("00000016-0000-0000-C000-000000000046"),InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IOleMessageFilter
	{
		// Handle incoming thread requests. 
		[PreserveSig]
		int HandleInComingCall(int dwCallType, IntPtr hTaskCaller, int dwTickCount, IntPtr lpInterfaceInfo);

		// Thread call was rejected, so try again.
		[PreserveSig]
		int RetryRejectedCall(IntPtr hTaskCallee, int dwTickCount, int dwRejectType); 

		[PreserveSig]
		int MessagePending(IntPtr hTaskCallee, int dwTickCount, int dwPendingType);
	}

	#endregion 

	#region "IOleMessageFilter enums"

	public enum SERVERCALL
	{
		SERVERCALL_ISHANDLED = 0,
		SERVERCALL_REJECTED  = 1,
		SERVERCALL_RETRYLATER= 2
	}

	public enum PENDINGMSG
	{
		PENDINGMSG_CANCELCALL    = 0,
		PENDINGMSG_WAITNOPROCESS = 1 ,
		PENDINGMSG_WAITDEFPROCESS= 2 ,
	}

	public enum ORREJECT
	{
		REJECTED_NO_REASON = 0,
		REJECTED_NOT_STARTED = 1 ,
		REJECTED_BUSY = 2,
	}

	#endregion
}
