namespace Mach1ManagerNET
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Inventory notice for one tag: a timestamp, the EPC and optional Gen2 read data, signal and
    /// antenna details, and sighting counters.
    /// </summary>
    public struct MAPI_DATA_INVENTORY_NTF
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public uint[] Options;
        public MAPI_TIMESTAMP Timestamp;
        /// <summary>
        /// Epc and Gen2ReadData are unmanaged addresses whose byte counts are EpcLen and
        /// Gen2ReadDataLen. Copy the data out, for example with Marshal.Copy, before the native
        /// buffer can go away.
        /// </summary>
        public IntPtr Epc;
        public uint EpcLen;
        public byte Halted;
        public byte Rssi;
        public ushort Gen2Pc;
        public ushort EpcCrc;
        public byte Gen2ReadResultCode;
        public IntPtr Gen2ReadData;
        public uint Gen2ReadDataLen;
        public ushort Gen2Handle;
        public byte Antenna;
        public ushort ReadCount;
        public uint FirstSeenAgo;
        public uint LastSeenAgo;
        public byte AccumulationStatus;
    }
}
