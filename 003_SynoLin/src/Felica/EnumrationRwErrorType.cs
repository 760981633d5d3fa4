/*
 * Error codes a FeliCa reader/writer layer reports, stored as uint. RW_ERROR_NOT_OCCURRED (100,
 * 0x64) is the lowest value and the no-error result, and the others run up to 0xbd (189). Values
 * are written partly in decimal and partly in hex, so compare them by numeric value rather than by
 * how they look. A few values appear under two names, so names and values do not map one to one.
 */
namespace Felica
{
    /// <summary>
    /// The underlying type is uint, so default(EnumrationRwErrorType) is 0, which matches no named
    /// member; Enum.IsDefined returns false for it and ToString prints "0". An unset field of this
    /// type therefore reads neither as success nor as a listed error.
    /// </summary>
    public enum EnumrationRwErrorType : uint
    {
        RW_API_NOT_IMPLEMENTED_FOR_THIS_PLATHOME = 0xad,
        RW_CALL_BACK_PARAMETERS_NOT_SETTED = 0xa3,
        RW_CARD_NOT_FOUND = 0x9d,
        RW_CARD_STATUS_FLAG_ERROR = 0x9f,
        RW_CIPHER_DATA_LOAD_ERROR = 0x8d,
        RW_CIPHER_DATA_SAVE_ERROR = 0x8e,
        RW_COMMAND_CHECKSUM_ERROR = 0xb3,
        RW_COMMAND_IDTR_ERROR = 0xb4,
        RW_COMMAND_NOT_FOUND = 0x84,
        RW_COMMAND_PLUGIN_NOT_FOUND = 0x80,
        /// <summary>
        /// Shares 0x8a with RW_COMMUNICATIONS_PORT_PURGING_ERROR. ToString on 0x8a yields only one
        /// of the two names, and a switch cannot list both as case labels because they are the same
        /// constant.
        /// </summary>
        RW_COMMUNICATIONAS_PORT_PURGING_ERROR = 0x8a,
        /// <summary>
        /// Shares 0x87 with RW_COMMUNICATIONS_PORT_SET_TIME_OUT_ERROR, with the same ToString and
        /// switch consequences as the pair above.
        /// </summary>
        RW_COMMUNICATIONAS_PORT_SET_TIME_OUT_ERROR = 0x87,
        RW_COMMUNICATIONS_PARITY_ERROR = 0x93,
        RW_COMMUNICATIONS_PORT_ALREADY_OPENED = 0x79,
        RW_COMMUNICATIONS_PORT_INITIALIZE_ERROR = 0x86,
        RW_COMMUNICATIONS_PORT_MASKING_ERROR = 0x89,
        RW_COMMUNICATIONS_PORT_NOT_FOUND = 0x76,
        /// <summary>
        /// Decimal 120 is 0x78, between RW_COMMUNICATIONS_PORT_OPEN_ERROR (0x77) and
        /// RW_COMMUNICATIONS_PORT_ALREADY_OPENED (0x79).
        /// </summary>
        RW_COMMUNICATIONS_PORT_NOT_OPENED = 120,
        RW_COMMUNICATIONS_PORT_OPEN_ERROR = 0x77,
        RW_COMMUNICATIONS_PORT_PURGING_ERROR = 0x8a,
        RW_COMMUNICATIONS_PORT_SET_TIME_OUT_ERROR = 0x87,
        RW_DATA_RECEIVING_ERROR = 0x9b,
        RW_DATA_RECEIVING_TIME_OUT = 0x9c,
        RW_DATA_SENDING_ERROR = 0x99,
        RW_DATA_SENDING_TIME_OUT = 0x9a,
        RW_DEVICE_PLUGIN_NOT_FOUND = 0x81,
        RW_DIRECTORY_ALREADY_OPENED = 0x74,
        RW_DIRECTORY_NOT_FOUND = 0x71,
        RW_DIRECTORY_NOT_OPENED = 0x73,
        RW_DIRECTORY_OPEN_ERROR = 0x72,
        /// <summary>
        /// Decimal 160 is 0xa0, just after RW_USER_KEY_ERROR's neighbour 0x9f.
        /// </summary>
        RW_DUMB_RESPONSE_PACKET_NOT_RECEIVED = 160,
        RW_FILE_ALREADY_OPENED = 0x6f,
        RW_FILE_NOT_FOUND = 0x6c,
        RW_FILE_NOT_OPENED = 110,
        RW_FILE_OPEN_ERROR = 0x6d,
        RW_GET_ACCESS_AUTHORITY_ERROR = 0xbc,
        RW_GUID_DEVICE_INFORMATION_SET_ERROR = 170,
        RW_GUID_INTERFACE_DATA_ERROR = 0xab,
        RW_GUID_SYMBOLIC_DATA_ERROR = 0xac,
        RW_ILLEGAL_ARGUMENT = 0x66,
        RW_ILLEGAL_COMMAND_PACKET = 0xb9,
        RW_ILLEGAL_COMMUNICATIONS_PORT_STATUS = 0x88,
        RW_ILLEGAL_PACKET_RECEIVED = 150,
        RW_ILLEGAL_TRANSACTION_KEY = 0x92,
        RW_INVALID_BAUD_RATE = 0x7b,
        RW_INVALID_CARD_INDEX = 0x9e,
        RW_INVALID_COMMAND_CODE = 0xb7,
        RW_INVALID_COMMAND_PACKET_PARAMETER = 0xb6,
        RW_INVALID_COMMUNICATIONS_PORT_NAME = 0x75,
        RW_INVALID_DIRECTORY_NAME = 0x70,
        RW_INVALID_FILE_NAME = 0x6b,
        RW_INVALID_TIME_OUT = 0x7a,
        RW_LIBRARY_ALREADY_INITIALIZED = 0x6a,
        RW_LIBRARY_NOT_INITIALIZED = 0x69,
        RW_LOCK_TIMEOUT = 0xbb,
        RW_MEMORY_ALLOCATION_ERROR = 0x67,
        RW_MESSAGE_OF_READER_WRITER_CONNECT_REGISTRATION_ERROR = 0xa4,
        RW_MESSAGE_OF_READER_WRITER_PULLOUT_REGISTRATION_ERROR = 0xa5,
        RW_NAK_RECEIVED = 0x94,
        RW_NO_SYSTEM_RESOURCES_ERROR = 0xb2,
        RW_PLAIN_DATA_LOAD_ERROR = 0x8b,
        RW_PLAIN_DATA_SAVE_ERROR = 140,
        RW_PLUG_AND_PLAY_WATCH_FOR_CALL_BACK_ALREADY_STARTED = 0xa7,
        RW_PLUG_AND_PLAY_WATCH_FOR_CALL_BACK_NOT_STARTED = 0xa6,
        RW_PLUGIN_NOT_FOUND = 0x7f,
        RW_PLUGINS_HOME_DIRECTORY_NOT_FOUND = 0x7d,
        RW_PLUGINS_HOME_DIRECTORY_NOT_SETTED = 0x7c,
        RW_PLUGINS_INITIALIZE_ERROR = 0x7e,
        RW_READER_WRITER_DISCONNECTED = 0xb1,
        RW_READER_WRITER_MODE_ERROR = 0xb5,
        RW_READER_WRITER_UNIT_NUMBER_ERROR = 0xba,
        RW_READER_WRITER_VERSION_MISMATCH = 0xb8,
        RW_READER_WRITER_VERSION_UNSUPPORTED = 0xbd,
        RW_RESPONSE_PACKET_NOT_RECEIVED = 0x98,
        RW_RANDOM_NUMBER_NOT_SETTED = 0x8f,
        RW_REQUEST_SYSTEM_CODE_ERROR = 0xae,
        /// <summary>
        /// Success is 100, not 0, so a check such as result != 0 treats success as a failure;
        /// compare against this member instead.
        /// </summary>
        RW_ERROR_NOT_OCCURRED = 100,
        RW_SCRIPT_EXECUTION_ERROR = 0x85,
        RW_SEARCH_SERVICE_CODE_ERROR = 0xaf,
        RW_SECURITY_PLUGIN_NOT_FOUND = 130,
        RW_SESSION_COUNT_OVER = 0x97,
        RW_SYNTAX_ERROR = 0x95,
        RW_TABLE_ACCESS_ERROR = 0x83,
        RW_THREAD_CREATION_ERROR = 0x68,
        RW_TRANSACTION_ID_NOT_SETTED = 0x90,
        RW_TRANSACTION_KEY_ACCESS_ERROR = 0x91,
        RW_UNKNOWN_ERROR = 0x65,
        RW_USB_COMMUNICATION_ERROR = 0xb0,
        RW_USER_KEY_ERROR = 0xa1,
        RW_USER_KEY_EXPIRATION = 0xa2,
        RW_WINDOW_CLASS_OF_PLUG_AND_PLAY_REGISTRATION_ERROR = 0xa8,
        RW_WINDOW_OF_PLUG_AND_PLAY_CREATE_ERROR = 0xa9
    }
}
