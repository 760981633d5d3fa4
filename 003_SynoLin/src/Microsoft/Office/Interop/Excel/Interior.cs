/*
 * Local COM declaration of a cell interior that exposes only Color.
 */
namespace Microsoft.Office.Interop.Excel
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [TypeIdentifier, InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("00020870-0000-0000-C000-000000000046"), ComImport]
    public interface Interior
    {
        /// <summary>
        /// Color is object on both get and set, marshalled as a VARIANT, so callers cast the value
        /// read and may pass any value a VARIANT can carry.
        /// </summary>
        [DispId(99)]
        object Color { [DispId(99), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.Struct)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)] [param: In, MarshalAs(UnmanagedType.Struct)] set; }
    }
}
