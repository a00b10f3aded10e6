/*
 * Declares the delegate for the business-type refresh event, which passes the affected document
 * and topic as COM interfaces.
 */
using System.Runtime.InteropServices;

namespace Elnerex.MindManager.Interop
{
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.IBusinessTypeEvents_RefreshEventHandler")]
    public delegate void IBusinessTypeEvents_RefreshEventHandler(
        [In, MarshalAs(UnmanagedType.Interface)] Document pDocument, 
        [In, MarshalAs(UnmanagedType.Interface)] Topic pTopic);
}
