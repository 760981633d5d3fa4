/*
 * Delegate for a command bar button click event, declared locally and matched to the Office type
 * through TypeIdentifier.
 */
namespace Microsoft.Office.Core
{
    using Microsoft.Office.Interop.Excel;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Ctrl arrives as a COM interface. CancelDefault is passed by reference in both directions, so
    /// a value the handler assigns is returned to the event source.
    /// </summary>
    [TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core._CommandBarButtonEvents_ClickEventHandler")]
    public delegate void _CommandBarButtonEvents_ClickEventHandler([In, MarshalAs(UnmanagedType.Interface)] CommandBarButton Ctrl, [In, Out] ref bool CancelDefault);
}
