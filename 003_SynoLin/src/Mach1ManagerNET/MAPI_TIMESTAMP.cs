/*
 * Timestamp split into whole Seconds plus a finer USeconds count, both uint.
 */
namespace Mach1ManagerNET
{
    public struct MAPI_TIMESTAMP
    {
        public uint Seconds;
        public uint USeconds;
    }
}
