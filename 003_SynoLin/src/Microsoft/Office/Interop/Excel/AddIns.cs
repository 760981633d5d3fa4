/*
 * Local COM declaration of Excel's add-in collection, offering Count and enumeration.
 */
namespace Microsoft.Office.Interop.Excel
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, TypeIdentifier, Guid("00020858-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface AddIns : IEnumerable
    {
        /// <summary>
        /// The index is marshalled as a VARIANT, so any value convertible to one can be passed.
        /// DispId 0 with IndexerName _Default makes this the COM default member.
        /// </summary>
        [IndexerName("_Default"), DispId(0)]
        AddIn this[[In, MarshalAs(UnmanagedType.Struct)] object Index] { [DispId(0), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        /// <summary>
        /// Read-only count under DispId 118; foreach works through the IEnumerable base.
        /// </summary>
        [DispId(118)]
        int Count { [DispId(118), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }
}
