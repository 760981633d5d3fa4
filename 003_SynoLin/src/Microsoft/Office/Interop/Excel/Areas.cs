/*
 * Local COM declaration of the areas of an Excel range, with Count and an indexer.
 */
namespace Microsoft.Office.Interop.Excel
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("00020860-0000-0000-C000-000000000046"), TypeIdentifier]
    public interface Areas : IEnumerable
    {
        [DispId(118)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(118)] get; }

        /// <summary>
        /// Takes a plain int index, and Excel collections number their items from 1. Each element
        /// comes back as a Range interface.
        /// </summary>
        [DispId(0), IndexerName("_Default")]
        Microsoft.Office.Interop.Excel.Range this[[In] int Index] { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    }
}
