/*
 * Connection failure kinds numbered 0 to 4, declared out of numeric order. Because
 * MAPI_CONNECT_ERROR_ADDRESS is 0, an unset value reads as an address error.
 */
namespace Mach1ManagerNET
{
    public enum MAPI_CONNECT_ERROR_TYPE
    {
        MAPI_CONNECT_ERROR_ADDRESS = 0,
        MAPI_CONNECT_ERROR_BUSY_KNOWN = 3,
        MAPI_CONNECT_ERROR_BUSY_UNKNOWN = 2,
        MAPI_CONNECT_ERROR_CONNECTION = 1,
        MAPI_CONNECT_ERROR_MACH1_INCOMPATIBLE = 4
    }
}
