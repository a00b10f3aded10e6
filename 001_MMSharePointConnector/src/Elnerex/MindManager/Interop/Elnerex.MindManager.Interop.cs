#pragma warning disable 108
#pragma warning disable 114

namespace Elnerex.MindManager.Interop
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Reflection;
    
    using Extensibility;

    /// <summary>
    /// This interface is not dispatch-only, so its members occupy vtable slots in declaration order
    /// after the ICallbackBase slots and must follow the type library. Each accessor is
    /// InternalCall, so calls go to the COM object and have no managed body.
    /// </summary>
    [Guid("4B6797A2-1507-4AC0-9002-5F852C4DFC41")]
    [TypeIdentifier]
    [ComImport]
    public interface ICommand : Elnerex.MindManager.Interop.ICallbackBase
    {
        [DispId(34)]
        string Caption
        {
            [DispId(34)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(34)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            set;
        }
        
        [DispId(35)]
        string ImagePath
        {
            [DispId(35)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(35)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            set;
        }
        
        [DispId(36)]
        bool VisibleInDynamicMenu
        {
            [DispId(36)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(36)]
            [param: In]
            [MethodImpl(MethodImplOptions.InternalCall)]
            set;
        }
        
        [DispId(37)]
        string ToolTip
        {
            [DispId(37)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(37)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            set;
        }
        
        [DispId(101)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetDynamicMenu([In] Elnerex.MindManager.Interop.MmDynamicMenu newMenu, [In] bool isMutable = false);
        
        [DispId(70001)]
        string LargeImagePath
        {
            [DispId(70001)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(70001)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            set;
        }
        
        [DispId(100001)]
        bool VisibleInRibbon
        {
            [DispId(100001)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(100001)]
            [param: In]
            [MethodImpl(MethodImplOptions.InternalCall)]
            set;
        }
    }
    
    /// <summary>
    /// Dispatch-only source interface. The host raises these events by DispId, so the ids must
    /// match the type library while member order does not matter.
    /// </summary>
    [Guid("86EC8285-4BDB-49D8-91CF-70B6E27D60C5")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeIdentifier]
    [ComImport]
    public interface ICommandEvents
    {
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Click();
        
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateState([In, Out] ref bool pEnabled, [In, Out] ref bool pChecked);
        
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateCommand();
    }

    /// <summary>
    /// The TypeIdentifier scope and name on each delegate let it unify with the matching delegate
    /// in any other assembly that embeds the same library.
    /// </summary>
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.ICommandEvents_ClickEventHandler")]
    public delegate void ICommandEvents_ClickEventHandler();
    
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.ICommandEvents_UpdateStateEventHandler")]
    public delegate void ICommandEvents_UpdateStateEventHandler([In, Out] ref bool pEnabled, [In, Out] ref bool pChecked);
    
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.ICommandEvents_UpdateCommandEventHandler")]
    public delegate void ICommandEvents_UpdateCommandEventHandler();
    
    /// <summary>
    /// ComEventInterface ties these events to the host's ICommandEvents source, so adding a handler
    /// subscribes through COM event interop.
    /// </summary>
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.ICommandEvents_Event")]
    [ComImport]
    [ComEventInterface(typeof(Elnerex.MindManager.Interop.ICommandEvents), typeof(Elnerex.MindManager.Interop.ICommandEvents))]
    public interface ICommandEvents_Event
    {
        event Elnerex.MindManager.Interop.ICommandEvents_ClickEventHandler Click;
        event Elnerex.MindManager.Interop.ICommandEvents_UpdateStateEventHandler UpdateState;
        event Elnerex.MindManager.Interop.ICommandEvents_UpdateCommandEventHandler UpdateCommand;
    }

    [Guid("E9FB3F2D-1710-492B-987B-18DC000E8821")]
    [TypeIdentifier]
    [DefaultMember("Item")]
    [ComImport]
    public interface IControls : System.Collections.IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard enumerator id. The custom marshaler turns the returned
        /// IEnumVARIANT into an IEnumerator, which lets foreach walk the controls.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        System.Collections.IEnumerator GetEnumerator();

        /// <summary>
        /// index is optional and defaults to 0, so AddButton(command) is a valid call.
        /// </summary>
        [DispId(100)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Elnerex.MindManager.Interop.Control AddButton([In] [MarshalAs(UnmanagedType.Interface)] Elnerex.MindManager.Interop.Command pCommand, [In, Optional] [DefaultParameterValue(0)] int index);

        [DispId(102)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void AddSeparator([In, Optional] [DefaultParameterValue(0)] int index);
    }
    
    /// <summary>
    /// pCancel is an out parameter, so every handler must assign it before returning.
    /// </summary>
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.IDataContainerDefinitionEvents_StartEditorEventHandler")]
    public delegate void IDataContainerDefinitionEvents_StartEditorEventHandler([In, MarshalAs(UnmanagedType.Interface)] Elnerex.MindManager.Interop.Topic pTopic, out bool pCancel);
}
#pragma warning restore 1591
