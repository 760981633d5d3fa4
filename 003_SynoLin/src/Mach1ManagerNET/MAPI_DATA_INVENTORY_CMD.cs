/*
 * Inventory command laid out for native marshalling. It holds two inventory filters (A and B) that
 * share one operation byte, a Gen2 read request, two halt filters (A and B) that share another
 * operation byte, and tag estimates.
 */
namespace Mach1ManagerNET
{
    using System;
    using System.Runtime.InteropServices;

    public struct MAPI_DATA_INVENTORY_CMD
    {
        /// <summary>
        /// ByValArray with SizeConst 2 embeds two uint values inside the struct instead of passing
        /// a pointer to an array.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public uint[] Options;
        public byte InventoryFilterOperation;
        public byte InventoryFilterAMembank;
        public ushort InventoryFilterABitOffset;
        public ushort InventoryFilterALength;
        /// <summary>
        /// Each pattern, mask or value is an IntPtr paired with a Len field. The struct carries
        /// only the address, so the memory it points to must stay valid while native code reads the
        /// command, and the Len field must match that buffer.
        /// </summary>
        public IntPtr InventoryFilterAPattern;
        public uint InventoryFilterAPatternLen;
        public byte InventoryFilterACompare;
        public byte InventoryFilterBMembank;
        public ushort InventoryFilterBBitOffset;
        public ushort InventoryFilterBLength;
        public IntPtr InventoryFilterBPattern;
        public uint InventoryFilterBPatternLen;
        public byte InventoryFilterBCompare;
        public byte Gen2ReadMemBank;
        public ushort Gen2ReadWordAddress;
        public byte Gen2ReadLength;
        public byte HaltFilterOperation;
        public byte HaltFilterAMembank;
        public ushort HaltFilterABitOffset;
        public ushort HaltFilterALength;
        /// <summary>
        /// Halt filters carry a separate mask and value buffer, each with its own length, where
        /// inventory filters carry a single pattern.
        /// </summary>
        public IntPtr HaltFilterAMask;
        public uint HaltFilterAMaskLen;
        public IntPtr HaltFilterAValue;
        public uint HaltFilterAValueLen;
        public byte HaltFilterACompare;
        public byte HaltFilterBMembank;
        public ushort HaltFilterBBitOffset;
        public ushort HaltFilterBLength;
        public IntPtr HaltFilterBMask;
        public uint HaltFilterBMaskLen;
        public IntPtr HaltFilterBValue;
        public uint HaltFilterBValueLen;
        public byte HaltFilterBCompare;
        public ushort TagPopulationEstimate;
        public ushort EstimatedTagTimeInField;
    }
}
