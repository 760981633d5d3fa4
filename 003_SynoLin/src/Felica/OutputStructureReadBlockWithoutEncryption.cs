/*
 * Result of an unencrypted block read: two status flags, returned block count, block data.
 */
namespace Felica
{
    public struct OutputStructureReadBlockWithoutEncryption
    {
        public int lngStatusFlag1;
        public int lngStatusFlag2;
        public int lngResultNumberOfBlocks;
        public int lngBlockData;
    }
}
