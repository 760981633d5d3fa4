Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' Bit flags selecting which framings are parsed and raised as events when no command is
	''' running.
	''' </summary>
	Public Enum GNetEventConstants
		GNetEvent_None = 0
		GNetEvent_GNetPlus = &H1
		GNetEvent_GNet = &H2
		GNetEvent_Both = &H3
	End Enum

	Public Enum GNetDataTypeConstants
		gnetByte = 0
		gnetByteArray
		gnetString
	End Enum

	''' <summary>
	''' Bit flags that can be combined; comMonitorAll sets all three.
	''' </summary>
	Public Enum CommMonitorTypeConstants
		comMonitorNone = &H0
		comMonitorRAW = &H1
		comMonitorGNetPlus = &H2
		comMonitorGNet = &H4
		comMonitorAll = &H7
	End Enum

	Public Enum CommMonitorEventConstants
		comEvOutput = 0
		comEvInput
	End Enum

	''' <summary>
	''' Device NAK codes are cast straight to this enum after masking, so a code without a member
	''' still appears as its number.
	''' </summary>
	Public Enum GNetErrorConstants
		IDS_MF_ERR_OK = &H0
		IDS_MF_ERR_CRCNZ = &H1
		IDS_MF_ERR_CRC = &H2
		IDS_MF_ERR_EMPTY = &H3
		IDS_MF_ERR_AUTH = &H4
		IDS_MF_ERR_PTY = &H5
		IDS_MF_ERR_CODE = &H6
		IDS_MF_ERR_UNKNOWN = &H7
		IDS_MF_ERR_SERNR = &H8
		IDS_MF_ERR_KEY = &H9
		IDS_MF_ERR_NOAUTH = &HA
		IDS_MF_ERR_BITCOUNT = &HB
		IDS_MF_ERR_BYTECOUNT = &HC
		IDS_MF_ERR_IDLE = &HD
		IDS_MF_ERR_TRANSFER = &HE
		IDS_MF_ERR_WRITE = &HF
		IDS_MF_ERR_INCR = &H10
		IDS_MF_ERR_DECR = &H11
		IDS_MF_ERR_READ = &H12
		IDS_MF_ERR_ORVERFLOW = &H13
		IDS_MF_ERR_POLLING = &H14
		IDS_MF_ERR_FRAMING = &H15
		IDS_MF_ERR_ACCESS = &H16
		IDS_MF_ERR_UNKNOWNCMD = &H17
		IDS_MF_ERR_COLLISION = &H18
		IDS_MF_ERR_INIT = &H19
		IDS_MF_ERR_INTERFACE = &H1A
		IDS_MF_ERR_TIMEOUT = &H1B
		IDS_MF_ERR_NOBIT = &H1C
		IDS_MF_ERR_MFUNKNOWN = &H1D
		IDS_MF_ERR_QUIT = &H1E
		IDS_MF_ERR_NOTAG = &H1F
		IDS_MF_ERR_CHKFAILED = &H20
		IDS_MF_ERR_COMP = &H21
		IDS_MF_ERR_RXBUFOVER = &H22
		IDS_MF_ERR_SENDNR = &H23
		IDS_MF_ERR_TXBUFOVER = &H24
		IDS_MF_ERR_BAUDRATE = &H25
		IDS_MF_ERR_BAUD_REQ = &H26
		IDS_MF_ERR_PARAM = &H27
		IDS_MF_ERR_BREAK = &H28
		IDS_MF_ERR_NY_IMP = &H29
		IDS_MF_ERR_NORC500 = &H2A
		IDS_MF_ERR_RC500NOTAUTH = &H2B
		IDS_MF_ERR_DESMODE = &H2C
		IDS_MF_ERR_HOSTAUTH = &H2D
		IDS_MF_ERR_LOADMODE = &H2E
		IDS_MF_ERR_DESKEY = &H2F
		IDS_MF_ERR_KEYLOAD = &H30
		IDS_MF_ERR_FIFOBUF = &H31
		IDS_MF_ERR_ADDRESS = &H32
		IDS_MF_ERR_DES_KEYLOAD = &H33
		IDS_MF_ERR_SEL_CNT = &H34
		IDS_MF_ERR_TESTMODE = &H35
		IDS_MF_ERR_TEST = &H36
		IDS_MF_ERR_TIMEOUTCOUNT = &H37
		IDS_MF_ERR_CMDABORT = &H38
		IDS_MF_ERR_INVALID_BASE = &H39
		IDS_MF_ERR_RC500_RESET = &H3A
		IDS_MF_ERR_WRONG_VALUE = &H3B
		IDS_MF_ERR_VALUE = &H3C
		IDS_MF_ERR_SAK = &H3D
		IDS_MF_ERR_DENY = &HE0
		IDS_MF_ERR_ILLEGAL = &HE4
		IDS_MF_ERR_OVERRUN = &HE6
		IDS_MF_ERR_CRC_ERROR = &HE7
		IDS_MF_ERR_OUTOFMEM = &HED
		IDS_MF_ERR_OUTOFRANGE = &HEE
		IDS_MF_ERR_UNKNOWN_ERROR = &HEF
		''' <summary>
		''' Codes from &amp;H200 up are set by this component itself for local failures, not by the
		''' device.
		''' </summary>
		IDS_GNET_ERR_UNKNOWN = &H200
		IDS_GNET_ERR_PORTCLOSE = &H201
		IDS_GNET_ERR_TIMEOUT = &H202
		IDS_GNET_ERR_LOSTBYTE = &H203
		IDS_GNET_ERR_OUTOFSIZE = &H204
		IDS_GNET_ERR_GNETCHKERR = &H205
		IDS_GNET_ERR_WAITCMDDONE = &H206
		IDS_GNET_ERR_USERCANCEL = &H207
	End Enum
End Class
End Namespace
