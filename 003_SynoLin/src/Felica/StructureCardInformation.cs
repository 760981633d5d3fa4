/*
 * Identifies a detected card by its IDm and PMm values, both held as int.
 */
namespace Felica
{
    public struct StructureCardInformation
    {
        public int lngCardIdm;
        public int lngCardPmm;
    }
}
