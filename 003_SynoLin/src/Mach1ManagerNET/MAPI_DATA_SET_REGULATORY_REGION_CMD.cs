namespace Mach1ManagerNET
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Regulatory region command with one inline option word and a ushort region value.
    /// </summary>
    public struct MAPI_DATA_SET_REGULATORY_REGION_CMD
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public uint[] Options;
        public ushort RegulatoryRegion;
    }
}
