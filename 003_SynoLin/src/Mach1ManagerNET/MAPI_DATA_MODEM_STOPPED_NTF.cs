namespace Mach1ManagerNET
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Notice that the modem stopped, with one option word, a timestamp and a stop reason.
    /// </summary>
    public struct MAPI_DATA_MODEM_STOPPED_NTF
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public uint[] Options;
        public MAPI_TIMESTAMP Timestamp;
        public byte ModemStopReason;
    }
}
