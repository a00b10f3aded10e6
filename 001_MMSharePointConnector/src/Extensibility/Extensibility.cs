using System;
using System.Runtime.InteropServices;
namespace Extensibility
{
	/// <summary>
	///		Interface IDTExtensibility2.
	/// </summary>
    [ComImport, Guid("B65AD801-ABAF-11D0-BB8B-00A0C90F2744")]
    [TypeIdentifier]
	public interface IDTExtensibility2
	{
		/// <summary>
		///		Implements the OnConnection method of the IDTExtensibility2 interface.
		///		Receives notification that the Add-in is being loaded.
		/// </summary>
		/// <param term='application'>
		///      Root object of the host application.
		/// </param>
		/// <param term='connectMode'>
		///      Describes how the Add-in is being loaded.
		/// </param>
		/// <param term='addInInst'>
		///      Object representing this Add-in.
		/// </param>
		/// <param term='custom'>
		///      Array of parameters that Are host application Are specific.
		/// </param>
        [DispId(1)]
		void OnConnection(
			[In, MarshalAs(UnmanagedType.IDispatch)] object Application, 
			[In] ext_ConnectMode ConnectMode, 
			[In, MarshalAs(UnmanagedType.IDispatch)] object AddInInst, 
			[In] ref Array custom);

		/// <summary>
		///		Implements the OnDisconnection method of the IDTExtensibility2 interface.
		///		Receives notification that the Add-in is being unloaded.
		/// </summary>
		/// <param term='disconnectMode'>
		///      Describes how the Add-in is being unloaded.
		/// </param>
		/// <param term='custom'>
		///      Array of parameters that Are host application Are specific.
		/// </param>
        [DispId(2)]
		void OnDisconnection(
			[In] ext_DisconnectMode RemoveMode, 
			[In] ref Array custom);

		/// <summary>
		///		Implements the OnAddInsUpdate method of the IDTExtensibility2 interface.
		///		Receives notification that the collection of Add-ins has changed.
		/// </summary>
		/// <param term='custom'>
		///      Array of parameters that Are host application Are specific.
		/// </param>
        [DispId(3)]
		void OnAddInsUpdate(
			[In] ref Array custom);

		/// <summary>
		///		Implements the OnStartupComplete method of the IDTExtensibility2 interface.
		///		Receives notification that the host application has completed loading.
		/// </summary>
		/// <param term='custom'>
		///      Array of parameters that Are host application Are specific.
		/// </param>
        [DispId(4)]
		void OnStartupComplete(
			[In] ref Array custom);

		/// <summary>
		///		Implements the OnBeginShutdown method of the IDTExtensibility2 interface.
		///		Receives notification that the host application is being unloaded.
		/// </summary>
		/// <param term='custom'>
		///      Array of parameters that Are host application Are specific.
		/// </param>
        [DispId(5)]

		void OnBeginShutdown(
			[In] ref Array custom);
	}

	/// <summary>
	///		Contains values for the connection mode.
	/// </summary>
    [Guid("289E9AF1-4973-11D1-AE81-00A0C90F26F4")]
    [TypeIdentifier("ac0714f2-3d04-11d1-ae7d-00a0c90f26f4", "Extensibility.ext_ConnectMode")]
	public enum ext_ConnectMode
	{
		/// <summary>
		///		After loading.
		/// </summary>
		ext_cm_AfterStartup		= 0,
		/// <summary>
		///		On load.
		/// </summary>
		ext_cm_Startup			= 1, 
		/// <summary>
		///		By an external program.
		/// </summary>
		ext_cm_External			= 2, 
		/// <summary>
		///		From the Command Line.
		/// </summary>
		ext_cm_CommandLine      = 3,
		/// <summary>
		///		By extensibility.
		/// </summary>
		ext_cm_Solution			= 4,
		/// <summary>
		///		From UISetup.
		/// </summary>
		ext_cm_UISetup          = 5,
	};

	/// <summary>
	///		Contains values describing the disconnect mode.
	/// </summary>
    [Guid("289E9AF2-4973-11D1-AE81-00A0C90F26F4")]
    [TypeIdentifier("ac0714f2-3d04-11d1-ae7d-00a0c90f26f4", "Extensibility.ext_DisconnectMode")]
	public enum ext_DisconnectMode
	{
		/// <summary>
		///		Host application is being shut down.
		/// </summary>
		ext_dm_HostShutdown,
		/// <summary>
		///		Connected user Has closed the Add-in.
		/// </summary>
		ext_dm_UserClosed,
		/// <summary>
		///		UISetup is complete.
		/// </summary>
		ext_dm_UISetupComplete,
		/// <summary>
		///		Solution is complete.
		/// </summary>
		ext_dm_SolutionClosed,
	};
}
