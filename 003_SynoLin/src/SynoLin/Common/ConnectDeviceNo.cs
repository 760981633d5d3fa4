namespace SynoLin.Common
{
    /// <summary>
    /// 接続番号: the connection-icon slot of each reader, the same numbers that getUseReader uses.
    /// </summary>
    public enum ConnectDeviceNo
    {
        ALIEN = 0,
        UNIFHF = 1,
        AT870 = 3,
        KDC200lib = 6,
        MRFID = 7,
        ACR122 = 8,
        FGREAD = 10,
        ASI4300 = 12,
        IMPINJ = 13,
        DENSO = 17,
        MORPHIC = 19,
        TOKIN = 20,
        BALTECH = 23,
        MURATA = 25,
        BLASTER = 26,
        AT388 = 27,
        STIXlib = 28,
        UR30lib = 29,
        ATD100 = 30,
        MASPRO = 31,
        ANDROID = 32,
        NURAPI = 38,
        ATM2000 = 40,
        A312 = 43,
        UTRSUN = 44,
        UTRSHR = 45,
        UART = 46,
        MR11 = 47,
        V780 = 48,
    }
}
