/*
 * Pairs a MAPI_DATA_TYPE tag with an unmanaged pointer; the tag is the only clue to how Data
 * should be read.
 */
namespace Mach1ManagerNET
{
    using System;

    public struct MAPI_DATA
    {
        public MAPI_DATA_TYPE Type;
        public IntPtr Data;
    }
}
