/*
 * Request for an unencrypted block read: card IDm, service count and list, block count and list.
 */
namespace Felica
{
    public struct InputStructureReadBlockWithoutEncryption
    {
        public int lngCardIdm;
        public byte bytNumberOfServices;
        public int lngServiceCodeList;
        public byte bytNumberOfBlocks;
        public int lngBlockList;
    }
}
