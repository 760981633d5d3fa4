/*
 * Internal system codes: Common and Edy share 0xfe00, Cyberne and Suica share 3, and Any is
 * 0xffff.
 */
namespace FelicaLib
{
    internal enum SystemCode
    {
        Any = 0xffff,
        Common = 0xfe00,
        Cyberne = 3,
        Edy = 0xfe00,
        Suica = 3
    }
}
