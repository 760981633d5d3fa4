/*
 * Declares the event delegates and the enums whose numbers the commands send or parse; buzzer
 * volume, mask flag and memory bank are sent as their integer values.
 */
using System;




namespace AlreLor.UHF_RFID.DOTR_WIN32
{
    internal delegate void CommandEventHandler(object sender, DOTREventArgs e);
    internal delegate void ReaderEventHandler(object sender, DOTREventArgs e);

    public enum enBuzzerVolume
    {
        Mute = 0,
        Low,
        High,
        Unknown = -1,
    }

    [Flags]
    public enum enChannel : uint
    {
        Ch08 = 1,
        Ch09 = 2,
        Ch10 = 4,
        Ch11 = 8,
        Ch12 = 16,
        Ch13 = 32,
        Ch14 = 64,
        /// <summary>
        /// ALL is the OR of the seven channel bits, 1 through 64.
        /// </summary>
        ALL = 127,
        None = 0
    }

    public enum enMaskFlag
    {
        None = 0,
        SelectMask = 2,
        UnSelectMask = 3
    }

    public enum enMemoryBank
    {
        RESERVED = 0,
        EPC,
        TID,
        USER
    }
}
