Imports System
Imports System.Threading
Imports System.Diagnostics
Imports System.Runtime.CompilerServices
Imports System.ComponentModel

Namespace com.cyteren
<System.Diagnostics.DebuggerNonUserCode()> _
Partial Friend Class UM800L
    Inherits System.ComponentModel.Component

#Region "Constants"

#Region "Protocol Constants"

    ''' <summary>
    ''' Both multi-tag reply timeouts are instance fields rather than constants, so each reader
    ''' object carries its own values and they can be changed at run time.
    ''' </summary>
    Private MULTI_READ_TAG_REPLY_TIMEOUT As Integer = 1000
    Private MULTI_WRITE_TAG_REPLY_TIMEOUT As Integer = 1000

    ''' <summary>
    ''' ANY_EPC and PREVIOUS_PASSWORD are both Nothing, so a null argument matches either value;
    ''' only PREVIOUS_EPC is a distinct string that can be recognised by comparison.
    ''' </summary>
    Public Const PREVIOUS_EPC As String = "PREVIOUS EPC"
    Public Const ANY_EPC As String = Nothing
    Public Const PREVIOUS_PASSWORD As String = Nothing
    Public Const READ_TO_END_OF_MEM_LENGTH As Integer = 0

    ''' <summary>
    ''' The EPC length byte holds the length in its low seven bits and a password flag in the top
    ''' bit. For example, &amp;H8C masked with EPCLEN_LENGTH_MASK gives &amp;H0C (12 bytes), with
    ''' EPCLEN_PASSWORD_FLAG set. The markers &amp;H7E and &amp;H7F sit at the top of the 7-bit
    ''' range, and &amp;H7F is also the mask value itself.
    ''' </summary>
    Private Const EPCLEN_EXTERN_HEADER As Byte = &H7E
    Private Const EPCLEN_PREVIOUS_EPC As Byte = &H7F
    Private Const EPCLEN_ANY_EPC As Byte = &H0
    Private Const EPCLEN_LENGTH_MASK As Byte = &H7F
    Private Const EPCLEN_PASSWORD_FLAG As Byte = &H80

    ''' <summary>
    ''' These are the ASCII ACK and NAK control characters.
    ''' </summary>
    Private Const GNET_NAK As Byte = &H15
    Private Const GNET_ACK As Byte = &H6

    ''' <summary>
    ''' A memory bank byte keeps flags in its upper three bits (&amp;HE0 = &amp;H80 + &amp;H40 +
    ''' &amp;H20) and the bank number in its lower five. For example, &amp;HA3 splits into flags
    ''' &amp;HA0 (query EPC plus lock) and bank 3.
    ''' </summary>
    Private Const MEM_BANK_QUERY_EPC_FLAG As Byte = &H80
    Private Const MEM_BANK_END_OF_DATA_FLAG As Byte = &H40
    Private Const MEM_BANK_LOCK_FLAG As Byte = &H20
    Private Const MEM_BANK_FLAGS_MASK As Byte = &HE0
    Private Const MEM_BANK_BANKS_MASK As Byte = &H1F

    ''' <summary>
    ''' This is the starting value of m_iMaxEEPRomReadWriteLen.
    ''' </summary>
    Private Const MAX_EEPROM_READ_WRITE_LEN As Integer = 128

#End Region

#Region "UM800L Constants"

    ''' <summary>
    ''' Only the listed members get their own text. UNKNOWN, and any integer cast into the enum
    ''' without a matching member, fall to Case Else and also read "Unknown".
    ''' </summary>
    Public Shared Function UM800LErrorCodeToName(ByVal iErrorCode As UM800LErrorCode) As String
        Select Case iErrorCode
            Case UM800LErrorCode.SUCCESS : Return "Success"
            Case UM800LErrorCode.UNKNOWN : Return "Unknown"
            Case UM800LErrorCode.NO_MEMORY : Return "No Memory"
            Case UM800LErrorCode.BUSY : Return "Busy"
            Case UM800LErrorCode.IO_ERROR : Return "I/O error"
            Case UM800LErrorCode.TIMEOUT : Return "Timeout"
            Case UM800LErrorCode.REQUEST : Return "Invalid request"
            Case UM800LErrorCode.NO_MESSAGE : Return "No message"
            Case UM800LErrorCode.PARAMETER : Return "Protocol Parameter"
            Case UM800LErrorCode.PROTOCOL : Return "Protocol"
            Case UM800LErrorCode.PROTOCOL_CRC : Return "Protocol CRC"
            Case UM800LErrorCode.CHIP_NO_RESPONSE : Return "No response"
            Case UM800LErrorCode.CHIP_HEADER : Return "Header bit"
            Case UM800LErrorCode.CHIP_PREAMBLE : Return "Preamble"
            Case UM800LErrorCode.CHIP_RX_COUNT : Return "Rx Count"
            Case UM800LErrorCode.CHIP_CRC : Return "Response CRC"
            Case UM800LErrorCode.CHIP_FIFO : Return "FIFO overflow"
            Case UM800LErrorCode.CHIP_REFLECTED_POWER : Return "Reflected power"
            Case UM800LErrorCode.CHIP_BUS_PINS : Return "Bus pins"
            Case UM800LErrorCode.CHIP_ENABLE_PIN : Return "Enable Pin"
            Case UM800LErrorCode.CHIP_CRYSTAL : Return "Crystal"
            Case UM800LErrorCode.CHIP_LOCK_PLL : Return "PLL can not lock"
            Case UM800LErrorCode.CHIP_RF_POWER_OFF : Return "RF Power off"
            Case UM800LErrorCode.GEN2_SELECT : Return "Select tag"
            Case UM800LErrorCode.GEN2_ACCESS : Return "Access Tag"
            Case UM800LErrorCode.GEN2_REQRN : Return "Requst RN16"
            Case UM800LErrorCode.GEN2_CHANNEL_TIMEOUT : Return "Channel timeout"
            Case UM800LErrorCode.GEN2_PC_LENGTH_ERROR : Return "PC Length"
            Case UM800LErrorCode.GEN2_WRITE_CHECK_ERROR : Return "Read back data check error after write tag"
            Case UM800LErrorCode.GEN2_HANDLE_ERROR : Return "Handle"
            Case UM800LErrorCode.GEN2_ACK_NO_EPC : Return "Ack no reply EPC"
            Case UM800LErrorCode.GEN2_CANNOT_ACCESS_TAG : Return "Can not access tag after reply EPC"
            Case UM800LErrorCode.GEN2_NOT_COVERED : Return "Not covered"
            Case UM800LErrorCode.GEN2_NO_SUPPORTED : Return "No supported"
            Case UM800LErrorCode.GEN2_PRIVILEGES : Return "Insufficient privileges"
            Case UM800LErrorCode.GEN2_MEMOORY_OVERRUN : Return "Memory overrun"
            Case UM800LErrorCode.GEN2_MEMORY_LOCK : Return "Memory Locked"
            Case UM800LErrorCode.GEN2_CRYPTO : Return "Crypto suite"
            Case UM800LErrorCode.GEN2_NOT_ENCAPSULATED : Return "Not encapsulated"
            Case UM800LErrorCode.GEN2_BUFFER_OVERFLOW : Return "Response buffer overflow"
            Case UM800LErrorCode.GEN2_SECUREITY_TIMEOUT : Return "Security timeout"
            Case UM800LErrorCode.GEN2_ERROR_NO_POWER : Return "Insufficient power"
            Case UM800LErrorCode.GEN2_ERROR_UNKNOWN : Return "Non-specific error"
            Case UM800LErrorCode.SLR900_INVALID_PASSWORD : Return "Invalid password"
            Case UM800LErrorCode.SLR900_BATTERY : Return "Battery"
            Case UM800LErrorCode.SLR900_INVALID_COMMAND : Return "Invalid command"
            Case UM800LErrorCode.SLR900_EEPROM_BUSY : Return "EEPROM Busy"
            Case UM800LErrorCode.GNETPLUS_UNKNOWN : Return "GNetPlus Unknown"
            Case UM800LErrorCode.GNETPLUS_PORTCLOSE : Return "Port is closed"
            Case UM800LErrorCode.GNETPLUS_TIMEOUT : Return "Command is timeout"
            Case UM800LErrorCode.GNETPLUS_LOSTBYTE : Return "Losing bytes on receive data"
            Case UM800LErrorCode.GNETPLUS_OUTOFSIZE : Return "Buffer is out of memory"
            Case UM800LErrorCode.GNETPLUS_GNETCHKERR : Return "GNetPlus CRC16 error"
            Case UM800LErrorCode.GNETPLUS_WAITCMDDONE : Return "Other GNetPlus command is running"
            Case UM800LErrorCode.GNETPLUS_USERCANCEL : Return "User cancel"
            Case Else : Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' When forcing is requested and the value fits in a byte, it is reinterpreted as a signed
    ''' byte. For example, 254 (&amp;HFE) becomes 254 - 256 = -2, which is then checked against the
    ''' defined enum values. Values with no member, and any exception, yield UNKNOWN. Without
    ''' forcing, 254 is checked as 254.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal iErrorCode As Integer, ByVal bIsForceToUM800LErrorCode As Boolean) As UM800LErrorCode
        Try
            ' The 0 to &HFF range check leaves negative and wider values untouched, so only
            ' byte-sized codes are shifted.
            If bIsForceToUM800LErrorCode AndAlso 0 <= iErrorCode AndAlso iErrorCode <= &HFF Then
                If iErrorCode > &H7F Then iErrorCode -= &H100
            End If
            If [Enum].IsDefined(GetType(UM800LErrorCode), CInt(iErrorCode)) Then
                Return CType(iErrorCode, UM800LErrorCode)
            Else
                Return UM800LErrorCode.UNKNOWN
            End If
        Catch ex As Exception
            Return UM800LErrorCode.UNKNOWN
        End Try
    End Function

    ''' <summary>
    ''' A Byte is always within 0 to 255, so this overload always applies the signed-byte conversion
    ''' to values above &amp;H7F.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal bErrorCode As Byte) As UM800LErrorCode
        Return ToUM800LErrorCode(bErrorCode, True)
    End Function

#End Region

#Region "Tag Constants"

    Public Const UHF_FREQUENCY_MIN_KHZ As Integer = 840000 ' 840 MHz
    Public Const UHF_FREQUENCY_MAX_KHZ As Integer = 960000 ' 960 MHz

    Public Const UHF_PC_BYTE_LENGTH As Integer = 2          ' PC 為 2 Bytes 長
    Public Const UHF_EPC_MAX_BYTE_LENGTH As Integer = 62    'EPC最多扣除PC(2 Bytes)為 62 Bytes
    ''' <summary>
    ''' This equals UHF_PC_BYTE_LENGTH plus UHF_EPC_MAX_BYTE_LENGTH (2 + 62) but is written as its
    ''' own literal, so the three constants must be changed together.
    ''' </summary>
    Public Const UHF_PC_EPC_MAX_BYTE_LENGTH As Integer = 64
#End Region

#Region "Inventory Constants"

    Private Const INVENTORY_TAG_RAISE_NEW_TAG_EVENT As Boolean = True
    ''' <summary>
    ''' This value also sizes m_oReflectPowerGValueTimeout.
    ''' </summary>
    Private Const INVENTORY_TAG_TIMEOUT As Integer = 500

    ''' <summary>
    ''' This shares the value &amp;H80 with MEM_BANK_QUERY_EPC_FLAG, so the bit's meaning depends on
    ''' which command's byte carries it.
    ''' </summary>
    Private Const MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG As Byte = &H80

    Private Const GEN2_EXTRA_COMMAND_CODE As Byte = &H69
    ''' <summary>
    ''' Unlike the byte-sized command codes around it, this code is a 16-bit value held in an
    ''' Integer.
    ''' </summary>
    Private Const GEN2_UNTRACEABLE_COMMAND_CODE As Integer = &HE200
    Private Const GEN2_UNTRACEABLE_COMMAND_BYTE_LENGTH As Integer = 9

#End Region

#Region "Frequency"

    ''' <summary>
    ''' The table is shared by all instances and has eight entries, indexed 0 to 7. Index 3 yields
    ''' 0, so any lookup must stay in that range and cope with a zero entry.
    ''' </summary>
    Private Shared ReadOnly m_iUHFMainRTable() As Integer = _
    {500, 250, 125, 0, _
    200, 100, 50, 25}

#End Region

#Region "Device Constants"

    ' Skyworks RF Test Mode Command
    Private Const UE600_CMD_TEST As Byte = &HF0

    ' Radio test mode
    Private Const RADIO_TEST_MODE_STOP As Byte = &H0
    ''' <summary>
    ''' The test modes are consecutive values from 0 (stop) to 3.
    ''' </summary>
    Private Const RADIO_TEST_MODE_CONTINUOUS_WAVE As Byte = &H1
    Private Const RADIO_TEST_MODE_MODULATION As Byte = &H2
    Private Const RADIO_TEST_MODE_HOPPING As Byte = &H3

    ' GPIO Constants
    Public Const GPIO_ACTION_TOGGLE_FLAG As Byte = &H20

    Private Const GPIO_DEFAULT_MAX_PINS As Integer = 14

    ' Gen2 Command Code
    Private Const UM800L_BUZZER_CONTROL As Byte = &HB0
    Private Const UM800L_SELECT_ANTENNA_MODE As Byte = &H1E

    ' Extra Gen2 Command Code/Flags
    Private Const UM800L_READ_TAG_DATA As Byte = &H81
    Private Const UM800L_WRITE_TAG_DATA As Byte = &H80
    ''' <summary>
    ''' This shares the value &amp;H80 with UM800L_WRITE_TAG_DATA.
    ''' </summary>
    Private Const REPLY_TAG_DATA_WITH_TID As Byte = &H80

    ' Private Extra Command Code / Flags
    Private Const DEVICE_DATA_CMD_CODE As Byte = &HDD
    ''' <summary>
    ''' For both get and set requests, the data offset equals the header length (2 and 3). The
    ''' unlock key offset of 2 coincides with the get data offset.
    ''' </summary>
    Private Const DEVICE_DATA_HEADER_LENGTH As Integer = 2
    Private Const DEVICE_DATA_CMD_DATA_OFFSET As Integer = 2
    Private Const DEVICE_DATA_SET_HEADER_LENGTH As Integer = 3
    Private Const DEVICE_DATA_CMD_SET_DATA_OFFSET As Integer = 3
    Private Const DEVICE_DATA_CMD_UNLOCK_KEY_OFFSET As Integer = 2

    ' GNetPlus UM800L Extra Command Code/Sub-Function
    Private Const UM800L_EXTRA_CMD As Byte = &HEA

    ' UM800L Extra Command Sub-Function
    Private Const UM800L_PROTECT_TAG_PRIVACY As Byte = &H71

    ' Block Command Code/Sub-Function
    Private Const BLOCK_COMMAND_CODE As Byte = &H73
    Private Const BLOCK_COMMAND_SUB_FUNCTION_BLOCK_BUFFER As Byte = &H0
    ''' <summary>
    ''' The no-reply flag is a high bit meant to combine with a sub-function. For example, block
    ''' write without reply is &amp;H01 Or &amp;H80 = &amp;H81.
    ''' </summary>
    Private Const BLOCK_COMMAND_SUB_FUNCTION_NO_REPLY_FLAG As Byte = &H80
    Private Const BLOCK_COMMAND_SUB_FUNCTION_BLOCK_WRITE As Byte = &H1

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' These events use the delegate types declared by IMSComm and GNetPlus, so handlers must match
    ''' those signatures.
    ''' </summary>
    Public Event OnPort As IMSComm.OnPortEventHandler

    Public Event OnPortOpen As GNetPlus.OnPortOpenHandler

    Public Event OnMonitor As GNetPlus.OnMonitorEventHandler

    Dim m_oNewTagType As Type   'NewTagType 作為 OnNewTag Event 內 New 出的 Class
    Public Property NewTagType() As Type
        Get
            Return m_oNewTagType
        End Get
        Set(ByVal oNewTagType As Type)
            ' The setter clears the field first, so an invalid type leaves it Nothing rather than
            ' keeping the old value, and no exception is raised. IsSubclassOf is False for TagInfo
            ' itself, so only strict subclasses are kept.
            m_oNewTagType = Nothing
            If oNewTagType IsNot Nothing AndAlso oNewTagType.IsSubclassOf(GetType(TagInfo)) Then
                m_oNewTagType = oNewTagType
            End If
        End Set
    End Property

    Public Event OnNewTag As OnNewTagHandler
    Public Event OnRemoveTag As OnRemoveTagHandler
    Public Event OnInventoryInfo As OnInventoryInfoHandler

    Public Event OnDeviceEvent As OnDeviceEventHandler
    Public Event OnSensorEvent As OnSensorEventHandler

#End Region

#Region "Members"

    ''' <summary>
    ''' The constructors always assign this field, and its events are bound through WithEvents.
    ''' </summary>
    Protected WithEvents m_oGNetPlus As GNetPlus

    Private m_iBusy As Integer

    ''' <summary>
    ''' This starts at the protocol maximum, and the flag below records whether the device-specific
    ''' length check has run.
    ''' </summary>
    Private m_iMaxEEPRomReadWriteLen As Integer = MAX_EEPROM_READ_WRITE_LEN
    Private m_bIsSupportEEPRomReadLenChecked As Boolean = False

    ''' <summary>
    ''' The checked flag and the supported flag are paired: the second is only meaningful once the
    ''' first is True.
    ''' </summary>
    Private m_bIsTagEventTypeChecked As Boolean
    Private m_bIsTagEventTypeSupported As Boolean

    Private components As System.ComponentModel.IContainer

    Private m_bXEPCExternFlag As XEPCExternFlagConstants = XEPCExternFlagConstants.None

    Private m_bIsCYTERENDevice As Boolean = False
    Private m_bIsCYTERENDeviceChecked As Boolean

    ''' <summary>
    ''' Each instance allocates its own two buffers, one for bit-based and one for byte-based
    ''' replies without EPC.
    ''' </summary>
    Private m_oGNetPlusBitsReplyWithoutEPC As ByteBuffer = New ByteBuffer()
    Private m_oGNetPlusBytesReplyWithoutEPC As ByteBuffer = New ByteBuffer()

    Private m_oCurrentTag As TagInfo

    Private m_bIsWaitForActiveMode As Boolean = False
    Private m_bIsSetActiveMode As Boolean

    Private m_bIsNewSetFrequencySupported As Boolean = False

    ''' <summary>
    ''' The device-info timeout starts at 200, while the reflected-power timeout uses
    ''' INVENTORY_TAG_TIMEOUT (500). The address field starts at -1, and m_iReflectPowerGValue below
    ''' starts the same way.
    ''' </summary>
    Private m_oGetDeviceInfoTimeout As Timeout = New Timeout(200)
    Private m_oDeviceInfo As DeviceInfo = Nothing
    Private m_iDeviceInfoOfAddress As Integer = -1
    Private m_szLastSensitivityDeviceInfo As String
    Private m_iLastSensitivitys As Integer() = Nothing

    Private m_iReflectPowerGValue As Integer = -1

    Private m_oReflectPowerGValueTimeout As Timeout = New Timeout(INVENTORY_TAG_TIMEOUT)

    ' Device Security Members
    Public m_bIsSupportSecurityCode As Boolean = False
    Public m_szSecurityCode As String

    Private m_bIsCheckGPIOMaxPins As Boolean = False
    Private m_bGPIOMaxPinNo As GPIOPinNoConstants = GPIOPinNoConstants.GPIO0
    Private m_iGPIOMaxPins As Integer = 0

    '触发源数量
    Private m_iTriggerMaxSourceCount As Integer = 0
    Private m_bIsCheckTriggerMaxSourceCount As Boolean = False

#End Region

#Region "Constructors"

    ''' <summary>
    ''' This runs the parameterless constructor first, then registers with the container so that
    ''' disposing the container disposes this component. A Nothing container skips registration.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Disconnect runs for both disposing and finalizing calls, and its exceptions are
            ' swallowed so the rest of the cleanup still happens.
            Disconnect()
        Catch ex As Exception
        End Try
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally guarantees that base disposal runs even if disposing components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New(ByVal ParamArray oMSComm() As IMSComm)
        Me.New(Nothing, Nothing, oMSComm)
    End Sub

    Public Sub New()
        ' The typed Nothing array makes the call bind to the private constructor; a bare Nothing
        ' would match several overloads.
        Me.New(Nothing, Nothing, CType(Nothing, IMSComm()))
    End Sub

    Public Sub New(ByVal szHIDCommPortPrefix As String)
        Me.New(szHIDCommPortPrefix, Nothing, CType(Nothing, IMSComm()))
    End Sub

    Public Sub New(ByVal oGNetPlus As GNetPlus)
        Me.New(Nothing, oGNetPlus, CType(Nothing, IMSComm()))
    End Sub

    ''' <summary>
    ''' The transport is chosen in order: a supplied GNetPlus is used as is; otherwise a non-empty
    ''' comm list; otherwise a non-numeric HID prefix with serial and TCP fallbacks; otherwise the
    ''' defaults. A numeric string such as "3", or an empty one, falls to the default branch and the
    ''' prefix is dropped.
    ''' </summary>
    Private Sub New(ByVal szHIDCommPortPrefix As String, ByVal oGNetPlus As GNetPlus, ByVal ParamArray oMSComms() As IMSComm)
        MyBase.New()

        If oGNetPlus Is Nothing Then
            If oMSComms IsNot Nothing AndAlso oMSComms.Length > 0 Then
                oGNetPlus = New GNetPlus(oMSComms)
            ElseIf szHIDCommPortPrefix IsNot Nothing AndAlso szHIDCommPortPrefix.Length > 0 AndAlso Not IsNumeric(szHIDCommPortPrefix) Then
                oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(szHIDCommPortPrefix), New MSComm(), New TCPClientComm()})
            Else
                oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(), New MSComm(), New TCPClientComm()})
            End If
        End If

        ' These settings are applied even to a caller-supplied GNetPlus, overwriting whatever it
        ' had.
        With oGNetPlus
            .ErrorCodeLength = 1
            .GNetPlusEventCode = &H11
            .GNetEvent = Global.com.cyteren.GNetPlus.GNetEventConstants.GNetEvent_Both
        End With

        m_oGNetPlus = oGNetPlus
    End Sub

    Public Sub AddMSComm(ByVal oMSComm As IMSComm)
        ' Every constructor path assigns m_oGNetPlus, so this call always has a target.
        m_oGNetPlus.AddMSComm(oMSComm)
    End Sub

#End Region

End Class
End Namespace
