namespace Mach1ManagerNET
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Regulatory region notice with one inline option word, a timestamp and a result code.
    /// </summary>
    public struct MAPI_DATA_SET_REGULATORY_REGION_NTF
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public uint[] Options;
        public MAPI_TIMESTAMP Timestamp;
        public byte ResultCode;
    }
}
