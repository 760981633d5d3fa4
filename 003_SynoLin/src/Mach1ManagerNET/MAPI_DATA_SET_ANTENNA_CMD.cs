namespace Mach1ManagerNET
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Antenna command with one inline option word and a byte of enabled antenna ports.
    /// </summary>
    public struct MAPI_DATA_SET_ANTENNA_CMD
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public uint[] Options;
        public byte EnabledAntennaPorts;
    }
}
