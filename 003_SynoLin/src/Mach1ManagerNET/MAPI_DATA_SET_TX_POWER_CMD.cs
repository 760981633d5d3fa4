namespace Mach1ManagerNET
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Transmit power command holding one overall TxPower byte plus an unmanaged per-antenna buffer
    /// whose length is TxPowerPerAntennaLen.
    /// </summary>
    public struct MAPI_DATA_SET_TX_POWER_CMD
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public uint[] Options;
        public byte TxPower;
        public IntPtr TxPowerPerAntenna;
        public uint TxPowerPerAntennaLen;
    }
}
