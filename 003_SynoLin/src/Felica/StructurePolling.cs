/*
 * Polling request made of a system code and a one-byte time slot.
 */
namespace Felica
{
    public struct StructurePolling
    {
        public int lngSystemCode;
        public byte bytTimeSlot;
    }
}
