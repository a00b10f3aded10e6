/*
 * Declares the delegate for the business-type event raised when a topic is added, receiving the
 * document and topic as COM interfaces. TypeIdentifier makes it equivalent to the same delegate
 * embedded elsewhere.
 */
using System.Runtime.InteropServices;

using Elnerex.MindManager.Interop;
using Elnerex.MindManager.Interop.MmAddIn;
using Elnerex.MindManager.Interop.Business;
using System.Windows.Forms;

namespace Elnerex.MindManager.Interop
{
    [TypeIdentifier("1E1D4AF9-6640-49C1-A33B-8CE8B47C9785", "Elnerex.MindManager.Interop.IBusinessTypeEvents_BusinessTopicAddedEventHandler")]
    public delegate void IBusinessTypeEvents_BusinessTopicAddedEventHandler(
    [In, MarshalAs(UnmanagedType.Interface)] Document pDocument, 
    [In, MarshalAs(UnmanagedType.Interface)] Topic pTopic);
}
