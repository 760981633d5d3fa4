Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' Limits for the packet data size: 255 fits the length byte, and MaxPackageDataSize never goes
	''' below 16.
	''' </summary>
	Public Const GNETPLUS_PACKAGE_MAX_DATA_SIZE As Integer = 255
	Public Const GNETPLUS_PACKAGE_MIN_DATA_SIZE As Integer = 16
	Private Const GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE As Integer = 128
	''' <summary>
	''' Used as a millisecond base: 50 between retries, 100 for the receive-thread wait, 250 after
	''' closing a port on a port switch.
	''' </summary>
	Private Const MAX_POST_EVENT_COUNT As Integer = 50

	''' <summary>
	''' Reflected CRC-16 parameters shared by the sender, the parser and GNetPlusCommand.
	''' </summary>
	Private Const CRC_PRESET As Integer = &HFFFF
	Private Const CRC_POLYNOM As Integer = &HA001

	'   %%gnet protocol
	Private Const GNET_SOH As Byte = &H1
	''' <summary>
	''' Text frames start with STX and end with CR; binary frames start with SOH.
	''' </summary>
	Private Const GNET_STX As Byte = &H2
	Private Const GNET_CR As Byte = &HD
	Protected Friend Const GNET_ACK As Byte = &H6
	Protected Friend Const GNET_NAK As Byte = &H15
	Private Const GNET_EVN As Byte = &H12

	''' <summary>
	''' Offsets within a stored frame, which does not include the SOH byte. Header size 5 counts
	''' address, function, length and the two CRC bytes.
	''' </summary>
	Friend Const GNETPACKAGE_ADDR As Integer = 0
	Friend Const GNETPACKAGE_FUNCTION As Integer = 1
	Friend Const GNETPACKAGE_LENGTH As Integer = 2
	Friend Const GNETPACKAGE_DATA As Integer = 3
	Friend Const GNETPACKAGE_HEADER_SIZE As Integer = 5

	' private constants for GNetPlus
	Private Const SOH As Byte = 1
	Private Const ACK As Byte = 6
	Private Const NAK As Byte = 21
	Private Const EVN As Byte = 18

	''' <summary>
	''' Offsets within a complete outgoing frame, including SOH. A frame with no data is 6 bytes
	''' long.
	''' </summary>
	Private Const GNETPLUS_HEADER As Integer = 0
	Private Const GNETPLUS_ADDRESS As Integer = 1
	Private Const GNETPLUS_FUNCTION As Integer = 2
	Private Const GNETPLUS_LENGTH As Integer = 3
	Private Const GNETPLUS_CRC16_H As Integer = 4
	Private Const GNETPLUS_CRC16_L As Integer = 5
	Private Const GNETPLUS_NO_DATA_SIZE As Integer = 6
	Private Const GNETPLUS_DATA As Integer = 4

	Private Const GNETPLUS_WITHOUT_CRC_SIZE As Integer = 3

	''' <summary>
	''' Bit flags for the command in progress; the mask members clear one bit with And.
	''' </summary>
	Private Enum GNetCMDModeConstants
		GNetCMD_None = 0
		GNetCMD_GNetPlus = &H1
		GNetCMD_GNetPlus_Mask = Not GNetCMD_GNetPlus
		GNetCMD_GNet = &H2
		GNetCMD_GNet_Mask = Not GNetCMD_GNet
	End Enum

	''' <summary>
	''' Parser state: idle, inside a binary frame, or inside a text frame.
	''' </summary>
	Private Enum OnReceivedConstants
		OnReceived_None = 0
		OnReceived_SOH = 1
		OnReceived_STX = 2
	End Enum
End Class
End Namespace
