/*
 * Local COM declaration of an Excel add-in that exposes only Installed and Name.
 */
namespace Microsoft.Office.Interop.Excel
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// TypeIdentifier lets the runtime treat this interface as the same type as any interface with
    /// this Guid, and the dual interface allows calls through the DispId values.
    /// </summary>
    [ComImport, TypeIdentifier, InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("00020857-0000-0000-C000-000000000046")]
    public interface AddIn
    {
        /// <summary>
        /// Installed can be read and written; Name is read-only and returned as a BSTR.
        /// </summary>
        [DispId(550)]
        bool Installed { [DispId(550), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [DispId(550), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }

        [DispId(110)]
        string Name { [DispId(110), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
    }
}
