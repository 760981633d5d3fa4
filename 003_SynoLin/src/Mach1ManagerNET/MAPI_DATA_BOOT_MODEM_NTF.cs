/*
 * Boot progress notice with two inline option words, a timestamp, a result code and PercentDone.
 */
namespace Mach1ManagerNET
{
    using System.Runtime.InteropServices;

    public struct MAPI_DATA_BOOT_MODEM_NTF
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public uint[] Options;
        public MAPI_TIMESTAMP Timestamp;
        public byte BootResultCode;
        public byte PercentDone;
    }
}
