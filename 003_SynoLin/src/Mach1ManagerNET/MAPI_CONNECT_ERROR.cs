/*
 * Connection failure report that pairs an error kind with an IP address held as uint.
 */
namespace Mach1ManagerNET
{
    public struct MAPI_CONNECT_ERROR
    {
        public MAPI_CONNECT_ERROR_TYPE ErrorType;
        public uint IpAddress;
    }
}
