namespace Phychips.Rcp
{
    /// <summary>
    /// CRC of the reader control protocol frames (BB ... 7E): CRC-16/CCITT, polynomial 0x1021,
    /// initial value 0xFFFF, over every byte after the BB preamble. The frames RED4 and MASPRO send
    /// carry it big-endian after the 7E end mark.
    /// </summary>
    public static class CRCCalculator
    {
        public static ushort Cal_CRC16(byte[] data)
        {
            ushort crc = 0xFFFF;
            for (int i = 1; i < data.Length; i++)
            {
                crc ^= (ushort)(data[i] << 8);
                for (int bit = 0; bit < 8; bit++)
                {
                    crc = (crc & 0x8000) != 0 ? (ushort)((crc << 1) ^ 0x1021) : (ushort)(crc << 1);
                }
            }
            return crc;
        }
    }
}
