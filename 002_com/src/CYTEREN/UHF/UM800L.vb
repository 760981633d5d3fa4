' Wraps a GNetPlus link to a UHF reader as a designer Component. The constructors either accept a
' GNetPlus instance or build one from HID, serial and TCP client transports, configure its
' error-code length and event mode, and store it in m_oGNetPlus, which AddMSComm and Dispose then
' rely on. Raw error bytes or integers are folded into the UM800LErrorCode enum by
' ToUM800LErrorCode, and UM800LErrorCodeToName turns them into display text. NewTagType lets a
' caller plug in a TagInfo subclass that NewTagInfo instantiates by reflection, falling back to
' plain TagInfo. The remaining constants describe flag bits, command codes and frame offsets used
' by the reader protocol.
Option Explicit On
Option Strict On

Imports CYTEREN.UHF.GNetPlus
Imports System.ComponentModel
Imports System.Threading

Namespace CYTEREN.UHF
<System.Diagnostics.DebuggerNonUserCode()> _
Partial Public Class UM800L
    Inherits Component

    ''' <summary>
    ''' These are instance fields rather than constants, so each reader object carries its own reply
    ''' timeout values.
    ''' </summary>
    Private MULTI_READ_TAG_REPLY_TIMEOUT As Integer = 1000
    Private MULTI_WRITE_TAG_REPLY_TIMEOUT As Integer = 1000


    Public Const PREVIOUS_EPC As String = "PREVIOUS EPC"
    ''' <summary>
    ''' ANY_EPC and PREVIOUS_PASSWORD are both Nothing, so a callee cannot tell them apart by value;
    ''' which one is meant depends on the parameter it is passed in.
    ''' </summary>
    Public Const ANY_EPC As String = Nothing
    Public Const PREVIOUS_PASSWORD As String = Nothing
    ''' <summary>
    ''' A length of 0 is the sentinel for reading to the end of the bank, so zero cannot request an
    ''' empty read.
    ''' </summary>
    Public Const READ_TO_END_OF_MEM_LENGTH = 0

    ''' <summary>
    ''' The EPC length byte packs a 7-bit length (masked by EPCLEN_LENGTH_MASK) with a password flag
    ''' in bit 7. Because EPCLEN_PREVIOUS_EPC equals the full mask, length 127 is reserved as the
    ''' previous-EPC marker, and 0 marks any EPC. Example: a 12-byte EPC with a password gives
    ''' &amp;H80 Or 12 = &amp;H8C.
    ''' </summary>
    Private Const EPCLEN_PREVIOUS_EPC As Byte = &H7F
    Private Const EPCLEN_ANY_EPC As Byte = &H0
    Private Const EPCLEN_LENGTH_MASK As Byte = &H7F ' EPC Length mask 0111 1111, Length: 0 ~ 127
    Private Const EPCLEN_PASSWORD_FLAG As Byte = &H80 ' Password flag, 1: have password

    ' GNetPlus ACK / NAK constant
    Private Const GNET_NAK As Byte = &H15
    ''' <summary>
    ''' ACK and NAK use the ASCII control codes of the same names.
    ''' </summary>
    Private Const GNET_ACK As Byte = &H06

    ' Memory Bank Constant
    Private Const MEM_BANK_QUERY_EPC_FLAG As Byte = &H80 ' 1000 0000
    ''' <summary>
    ''' A memory-bank byte keeps flags in the top three bits and the bank number in the low five.
    ''' Example: bank 3 with the lock flag is &amp;H20 Or 3 = &amp;H23; masking with
    ''' MEM_BANK_BANKS_MASK gives back 3, and masking with MEM_BANK_FLAGS_MASK gives &amp;H20.
    ''' </summary>
    Private Const MEM_BANK_END_OF_DATA_FLAG As Byte = &H40 ' 0100 0000
    Private Const MEM_BANK_LOCK_FLAG As Byte = &H20 ' 0010 0000
    Private Const MEM_BANK_FLAGS_MASK As Byte = MEM_BANK_QUERY_EPC_FLAG Or MEM_BANK_END_OF_DATA_FLAG Or MEM_BANK_LOCK_FLAG ' 1110 0000
    Private Const MEM_BANK_BANKS_MASK As Byte = &H1F ' 0001 1111

    Private Const MAX_EEPROM_READ_WRITE_LEN As Integer = 128

    Public Const UHF_PC_BYTE_LENGTH = 2
    Public Const UHF_EPC_MAX_BYTE_LENGTH = (16 * 3) + 14 ' 62
    Public Const UHF_PC_EPC_MAX_BYTE_LENGTH = UHF_EPC_MAX_BYTE_LENGTH + UHF_PC_BYTE_LENGTH '64

    ''' <summary>
    ''' OnPort, OnPortOpen and OnMonitor reuse the delegate types declared by IMSComm and GNetPlus,
    ''' so their handler signatures follow those types.
    ''' </summary>
    Public Event OnPort As IMSComm.OnPortEventHandler
    Public Event OnPortOpen As GNetPlus.OnPortOpenHandler
    Public Event OnMonitor As GNetPlus.OnMonitorEventHandler
    Private m_oNewTagType As Type
    Public Event OnNewTag As OnNewTagHandler
    Public Event OnRemoveTag As OnRemoveTagHandler
    Public Event OnInventoryInfo As OnInventoryInfoHandler
    Public Event OnDeviceEvent As OnDeviceEventHandler
    Public Event OnSensorEvent As OnSensorEventHandler
    ''' <summary>
    ''' WithEvents lets methods in this class bind to the transport's events with Handles clauses.
    ''' The private constructor assigns the field exactly once.
    ''' </summary>
    Protected WithEvents m_oGNetPlus As GNetPlus
    Private m_iBusy As Integer
    ''' <summary>
    ''' This is a per-instance copy of the EEPROM transfer limit. It starts from
    ''' MAX_EEPROM_READ_WRITE_LEN so it can change without touching the constant.
    ''' </summary>
    Private m_iMaxEEPRomReadWriteLen As Integer = MAX_EEPROM_READ_WRITE_LEN
    Private m_bIsSupportEEPRomReadLenChecked As Boolean = False
    Private m_bIsTagEventTypeChecked As Boolean
    Private m_bIsTagEventTypeSupported As Boolean

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' This is an eight-entry lookup table, so an index outside 0 to 7 throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared ReadOnly m_iUHFMainRTable() As Integer = {500, 250, 125, 0, 200, 100, 50, 25}

    ''' <summary>
    ''' Any value not matched, including an integer cast to the enum that names no member, falls to
    ''' Case Else. That returns "Unknown", the same text as UNKNOWN itself.
    ''' </summary>
    Public Shared Function UM800LErrorCodeToName(ByVal iErrorCode As UM800LErrorCode) As String
        Select Case iErrorCode
            Case UM800LErrorCode.SUCCESS
                UM800LErrorCodeToName = "Success"
            Case UM800LErrorCode.UNKNOWN
                UM800LErrorCodeToName = "Unknown"
            Case UM800LErrorCode.NO_MEMORY
                UM800LErrorCodeToName = "No Memory"
            Case UM800LErrorCode.BUSY
                UM800LErrorCodeToName = "Busy"
            Case UM800LErrorCode.IO_ERROR
                UM800LErrorCodeToName = "I/O error"
            Case UM800LErrorCode.TIMEOUT
                UM800LErrorCodeToName = "Timeout"
            Case UM800LErrorCode.REQUEST
                UM800LErrorCodeToName = "Invalid request"
            Case UM800LErrorCode.NO_MESSAGE
                UM800LErrorCodeToName = "No message"
            Case UM800LErrorCode.PARAMETER
                UM800LErrorCodeToName = "Protocol Parameter"
            Case UM800LErrorCode.PROTOCOL
                UM800LErrorCodeToName = "Protocol"
            Case UM800LErrorCode.PROTOCOL_CRC
                UM800LErrorCodeToName = "Protocol CRC"
            Case UM800LErrorCode.CHIP_NO_RESPONSE
                UM800LErrorCodeToName = "No response"
            Case UM800LErrorCode.CHIP_HEADER
                UM800LErrorCodeToName = "Header bit"
            Case UM800LErrorCode.CHIP_PREAMBLE
                UM800LErrorCodeToName = "Preamble"
            Case UM800LErrorCode.CHIP_RX_COUNT
                UM800LErrorCodeToName = "Rx Count"
            Case UM800LErrorCode.CHIP_CRC
                UM800LErrorCodeToName = "Response CRC"
            Case UM800LErrorCode.CHIP_FIFO
                UM800LErrorCodeToName = "FIFO overflow"
            Case UM800LErrorCode.CHIP_REFLECTED_POWER
                UM800LErrorCodeToName = "Reflected power"
            Case UM800LErrorCode.CHIP_BUS_PINS
                UM800LErrorCodeToName = "Bus pins"
            Case UM800LErrorCode.CHIP_ENABLE_PIN
                UM800LErrorCodeToName = "Enable Pin"
            Case UM800LErrorCode.CHIP_CRYSTAL
                UM800LErrorCodeToName = "Crystal"
            Case UM800LErrorCode.CHIP_LOCK_PLL
                UM800LErrorCodeToName = "PLL can not lock"
            Case UM800LErrorCode.CHIP_RF_POWER_OFF
                UM800LErrorCodeToName = "RF Power off"
            Case UM800LErrorCode.GEN2_SELECT
                UM800LErrorCodeToName = "Select tag"
            Case UM800LErrorCode.GEN2_ACCESS
                UM800LErrorCodeToName = "Access Tag"
            Case UM800LErrorCode.GEN2_REQRN
                UM800LErrorCodeToName = "Requst RN16"
            Case UM800LErrorCode.GEN2_CHANNEL_TIMEOUT
                UM800LErrorCodeToName = "Channel timeout"
            Case UM800LErrorCode.GEN2_PC_LENGTH_ERROR
                UM800LErrorCodeToName = "PC Length"
            Case UM800LErrorCode.GEN2_WRITE_CHECK_ERROR
                UM800LErrorCodeToName = "Read back data check error after write tag"
            Case UM800LErrorCode.GEN2_HANDLE_ERROR
                UM800LErrorCodeToName = "Handle"
            Case UM800LErrorCode.GEN2_ACK_NO_EPC
                UM800LErrorCodeToName = "Ack no reply EPC"
            Case UM800LErrorCode.GEN2_CANNOT_ACCESS_TAG
                UM800LErrorCodeToName = "Can not access tag after reply EPC"
            Case UM800LErrorCode.GEN2_NOT_COVERED
                UM800LErrorCodeToName = "Not covered"
            Case UM800LErrorCode.GEN2_NO_SUPPORTED
                UM800LErrorCodeToName = "No supported"
            Case UM800LErrorCode.GEN2_PRIVILEGES
                UM800LErrorCodeToName = "Insufficient privileges"
            Case UM800LErrorCode.GEN2_MEMOORY_OVERRUN
                UM800LErrorCodeToName = "Memory overrun"
            Case UM800LErrorCode.GEN2_MEMORY_LOCK
                UM800LErrorCodeToName = "Memory Locked"
            Case UM800LErrorCode.GEN2_CRYPTO
                UM800LErrorCodeToName = "Crypto suite"
            Case UM800LErrorCode.GEN2_NOT_ENCAPSULATED
                UM800LErrorCodeToName = "Not encapsulated"
            Case UM800LErrorCode.GEN2_BUFFER_OVERFLOW
                UM800LErrorCodeToName = "Response buffer overflow"
            Case UM800LErrorCode.GEN2_SECUREITY_TIMEOUT
                UM800LErrorCodeToName = "Security timeout"
            Case UM800LErrorCode.GEN2_ERROR_NO_POWER
                UM800LErrorCodeToName = "Insufficient power"
            Case UM800LErrorCode.GEN2_ERROR_UNKNOWN
                UM800LErrorCodeToName = "Non-specific error"
            Case UM800LErrorCode.SLR900_INVALID_PASSWORD
                UM800LErrorCodeToName = "Invalid password"
            Case UM800LErrorCode.SLR900_BATTERY
                UM800LErrorCodeToName = "Battery"
            Case UM800LErrorCode.SLR900_INVALID_COMMAND
                UM800LErrorCodeToName = "Invalid command"
            Case UM800LErrorCode.SLR900_EEPROM_BUSY
                UM800LErrorCodeToName = "EEPROM Busy"
            Case UM800LErrorCode.GNETPLUS_UNKNOWN
                UM800LErrorCodeToName = "GNetPlus Unknown"
            Case UM800LErrorCode.GNETPLUS_PORTCLOSE
                UM800LErrorCodeToName = "Port is closed"
            Case UM800LErrorCode.GNETPLUS_TIMEOUT
                UM800LErrorCodeToName = "Command is timeout"
            Case UM800LErrorCode.GNETPLUS_LOSTBYTE
                UM800LErrorCodeToName = "Losing bytes on receive data"
            Case UM800LErrorCode.GNETPLUS_OUTOFSIZE
                UM800LErrorCodeToName = "Buffer is out of memory"
            Case UM800LErrorCode.GNETPLUS_GNETCHKERR
                UM800LErrorCodeToName = "GNetPlus CRC16 error"
            Case UM800LErrorCode.GNETPLUS_WAITCMDDONE
                UM800LErrorCodeToName = "Other GNetPlus command is running"
            Case UM800LErrorCode.GNETPLUS_USERCANCEL
                UM800LErrorCodeToName = "User cancel"
            Case Else
                UM800LErrorCodeToName = "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' When forced, a value in 0 to 255 is treated as a signed byte before the enum lookup. Values
    ''' outside that range pass through unchanged. Anything the enum does not define becomes
    ''' UNKNOWN. The Try guards Enum.IsDefined, which throws when the value's type does not match
    ''' the enum's underlying type; any exception also yields UNKNOWN.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal iErrorCode As Integer, ByVal bIsForceToUM800LErrorCode As Boolean) As UM800LErrorCode
        Try
            If (bIsForceToUM800LErrorCode) Then
                Select Case iErrorCode
                    Case 0 To 255
                        ' Example: 250 becomes 250 - 256 = -6, while 127 stays 127. This lets
                        ' negative enum members be reached from a single reply byte.
                        If (iErrorCode > 127) Then
                            iErrorCode = iErrorCode - 256
                        End If
                End Select
            End If
            If ([Enum].IsDefined(GetType(UM800LErrorCode), iErrorCode)) Then
                ToUM800LErrorCode = CType(iErrorCode, UM800LErrorCode)
            Else
                ToUM800LErrorCode = UM800LErrorCode.UNKNOWN
            End If
        Catch ex As Exception
            ToUM800LErrorCode = UM800LErrorCode.UNKNOWN
        End Try
    End Function

    ''' <summary>
    ''' The byte overload always forces signed conversion, so a reply byte of &amp;HFF is looked up
    ''' as -1.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal bErrorCode As Byte) As UM800LErrorCode
        Return ToUM800LErrorCode(CInt(bErrorCode), True)
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New calls this class's own parameterless constructor, which builds the default
        ' transport list. That happens before the component is added to the container, so
        ' disposing the container also disposes this reader.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    ''' <summary>
    ''' Disconnect runs first, and its exceptions are swallowed so teardown continues.
    ''' MyBase.Dispose sits in Finally, so it runs even if disposing components throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            Disconnect()
        Catch ex As Exception

        End Try
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#Region "Execute callback handler"

#Region "GNetPlus Events"

    ''' <summary>
    ''' If called with no arguments, ParamArray passes an empty array. The private constructor
    ''' treats that as no transports and falls back to the default HID, serial and TCP list.
    ''' </summary>
    Public Sub New(ByVal ParamArray oMSComm() As IMSComm)
        Me.new(Nothing, Nothing, oMSComm)
    End Sub

    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The prefix is used only when it is non-empty and non-numeric. A string such as "3" is
    ''' ignored, and the default HID transport is created instead.
    ''' </summary>
    Public Sub New(ByVal szHIDCommPortPrefix As String)
        Me.new(szHIDCommPortPrefix, Nothing, Nothing)
    End Sub

    Public Sub New(ByVal oGNetPlus As GNetPlus)
        Me.new(Nothing, oGNetPlus, Nothing)
    End Sub

    ''' <summary>
    ''' Precedence is: supplied GNetPlus, then supplied transports, then HID prefix, then defaults.
    ''' The With block runs whatever the source, so a caller's own GNetPlus has its ErrorCodeLength,
    ''' event code and event mode overwritten.
    ''' </summary>
    Private Sub New(ByVal szHIDCommPortPrefix As String, ByVal oGNetPlus As GNetPlus, ByVal ParamArray oMSComms() As IMSComm)

        If (oGNetPlus Is Nothing) Then
            If (oMSComms IsNot Nothing AndAlso oMSComms.Length > 0) Then
                oGNetPlus = New GNetPlus(oMSComms)
            Else
                ' enumerate HID device
                If (szHIDCommPortPrefix IsNot Nothing AndAlso szHIDCommPortPrefix.Length > 0 AndAlso (Not IsNumeric(szHIDCommPortPrefix))) Then
                    ' The transport order is HID first, then serial, then TCP client. The same
                    ' order is used in both branches; only the HID constructor argument differs.
                    oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(szHIDCommPortPrefix), New MSComm(), New TCPClientComm()})
                Else
                    oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(), New MSComm(), New TCPClientComm()})
                End If
            End If
        End If

        With oGNetPlus
            ' A 1-byte error code matches the ToUM800LErrorCode(Byte) overload, which reads a
            ' signed byte.
            .ErrorCodeLength = 1
            .GNetPlusEventCode = &H11 ' &H10 CTS state change, &H11 DSR state change
            .GNetEvent = GNetEventConstants.GNetEvent_Both
        End With

        m_oGNetPlus = oGNetPlus
    End Sub

    ''' <summary>
    ''' This forwards to the GNetPlus instance. m_oGNetPlus is set by every constructor path, so it
    ''' is never Nothing here after construction.
    ''' </summary>
    Public Sub AddMSComm(ByVal oMSComm As IMSComm)
        m_oGNetPlus.AddMSComm(oMSComm)
    End Sub

#End Region

#Region "Tag Information"

    ''' <summary>
    ''' The setter first clears the field and keeps only strict subclasses of TagInfo. TagInfo
    ''' itself, or any unrelated type, silently leaves NewTagType as Nothing rather than the
    ''' rejected value.
    ''' </summary>
    Public Property NewTagType() As Type
        Get
            Return m_oNewTagType
        End Get
        Set(ByVal value As Type)
            m_oNewTagType = Nothing
            If (value IsNot Nothing) Then
                If (value.IsSubclassOf(GetType(TagInfo))) Then
                    m_oNewTagType = value
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Activator.CreateInstance needs a constructor on the custom type that accepts these nine
    ''' arguments. If none matches, or that constructor throws, the error is swallowed and a base
    ''' TagInfo is built from the same arguments, so the result is never Nothing.
    ''' </summary>
    Private Function NewTagInfo(ByVal iDeviceID As Integer, ByVal iIndex As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean, ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, ByVal oData As TagData, ByVal iAntenna As Integer) As TagInfo
        Dim oTagInfo As TagInfo = Nothing
        If (m_oNewTagType IsNot Nothing) Then
            Try
                oTagInfo = CType(Activator.CreateInstance(m_oNewTagType, iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna), TagInfo)
            Catch ex As Exception
                ' do nothing
            End Try
        End If
        If (oTagInfo Is Nothing) Then
            oTagInfo = New TagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna)
        End If
        NewTagInfo = oTagInfo
    End Function

    Private Const INVENTORY_TAG_RAISE_NEW_TAG_EVENT As Boolean = True
    ''' <summary>
    ''' This timeout value also seeds m_oReflectPowerGValueTimeout.
    ''' </summary>
    Private Const INVENTORY_TAG_TIMEOUT As Integer = 500


    ''' <summary>
    ''' This reuses bit 7, the same bit value as MEM_BANK_QUERY_EPC_FLAG, so its meaning depends on
    ''' which byte it is ORed into.
    ''' </summary>
    Private Const MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG As Byte = &H80

    Private m_bIsCYTERENDevice As Boolean = False
    Private m_bIsCYTERENDeviceChecked As Boolean

    Private m_oGNetPlusReplyWithoutEPC As New ByteBuffer()
    Private m_oCurrentTag As TagInfo

    '---------------------------------------------------------------------------
    ' Extra command code for hidden query bit (TRext, TR = 0)
    ' Command ID[1] + is READ[1] + IT[1] + RN[2] + Words[4] + Start Address[2] + MemID[1] + AP[1] + User Data[15] + RRC[2] = 30
    '---------------------------------------------------------------------------
    Private Const GEN2_EXTRA_COMMAND_CODE As Byte = &H69 ' 105

    ' Gen2 combine command code for hidden query bit (TRext, TR = 0) (v2.8 and later firmware only)
    ' I: Gen2 extra command [30] + N: Gen2 extra command [30] + RRC [2]
    Private Const GEN2_UNTRACEABLE_COMMAND_CODE As Integer = &HE200
    Private Const GEN2_UNTRACEABLE_COMMAND_BYTE_LENGTH As Integer = 9

    Private m_bIsWaitForActiveMode As Boolean = False
    Private m_bIsSetActiveMode As Boolean
    Private m_bIsNewSetFrequencySupported As Boolean = False  ' true: support Get/SetFrequencyInfo command

    Private m_oGetDeviceInfoTimeout As New Timeout(200)
    Private m_oDeviceInfo As DeviceInfo = Nothing
    Private m_iDeviceInfoOfAddress As Integer = -1
    Private m_szLastSensitivityDeviceInfo As String
    Private m_iLastSensitivitys() As Integer = Nothing
    ''' <summary>
    ''' The field is declared As Object and starts as a boxed Integer -1. Under Option Strict On,
    ''' every read must convert it explicitly.
    ''' </summary>
    Private m_iReflectPowerGValue As Object = (-1)
    Private m_oReflectPowerGValueTimeout As New Timeout(INVENTORY_TAG_TIMEOUT)
    Public m_bIsSupportSecurityCode As Boolean = False
    Public m_szSecurityCode As String

    Private Const UE600_CMD_TEST As Byte = &HF0 ' Test command (SS100 ~ IS600 only)

    ' Radio Test Mode (IS800 only)
    Private Const RADIO_TEST_MODE_STOP As Byte = &H0
    Private Const RADIO_TEST_MODE_CONTINUOUS_WAVE As Byte = &H1
    Private Const RADIO_TEST_MODE_MODULATION As Byte = &H2
    Private Const RADIO_TEST_MODE_HOPPING As Byte = &H3


    ' Gpio action toggle flag 0010 0000
    Public Const GPIO_ACTION_TOGGLE_FLAG As Byte = &H20

    ''' <summary>
    ''' This pin count is a default; m_iGPIOMaxPins starts at 0 and m_bIsCheckGPIOMaxPins starts
    ''' False, so no pin limit has been recorded when the object is built.
    ''' </summary>
    Private Const GPIO_DEFAULT_MAX_PINS As Integer = 14
    Private m_bIsCheckGPIOMaxPins As Boolean = False
    Private m_bGPIOMaxPinNo As GPIOPinNoConstants = GPIOPinNoConstants.GPIO0

    Private m_iGPIOMaxPins As Integer = 0

    ''' <summary>
    ''' Same pattern as the GPIO fields: a default count of 2, with the stored count 0 and its
    ''' checked flag False at construction.
    ''' </summary>
    Private Const TRIGGER_MAX_SOURCE_COUNT As Integer = 2
    Private m_bIsCheckTriggerMaxSourceCount As Boolean = False
    Private m_iTriggerMaxSourceCount As Integer = 0




    '-------------------------------------------------------------------------------
    ' UM800L_BUZZER_CONTROL
    '-------------------------------------------------------------------------------
    ' Parameters: Short + volume [1] + time [2] * (3 * 16)
    ' Return: Code [1]
    '        typedef struct _BUZZERPARAM
    '        {
    '           BYTE     bVolume; // 1 byte
    '           SHORT    iDelay;   // 2 bytes * 48 = 2 * 48, 96 bytes
    '        } BUZZERPARAM, * PBUZZERPARAM;
    Private Const UM800L_BUZZER_CONTROL As Byte = &HB0


    '-------------------------------------------------------------------------------
    ' UM800L_SELECT_ANTENNA_MODE
    '-------------------------------------------------------------------------------
    ' Parameters: Port[B:0 - 7] + Enable[B: 0 disable, 1 enable]
    ' Return: Error code[1]
    Private Const UM800L_SELECT_ANTENNA_MODE As Byte = &H1E


    ''' <summary>
    ''' The write and read tag-data command codes differ only in bit 0.
    ''' </summary>
    Private Const UM800L_WRITE_TAG_DATA As Byte = &H80
    Private Const UM800L_READ_TAG_DATA As Byte = &H81

    ''' <summary>
    ''' This shares the value &amp;H80 with UM800L_WRITE_TAG_DATA, but it is a separate reply flag,
    ''' not a command code.
    ''' </summary>
    Private Const REPLY_TAG_DATA_WITH_TID As Byte = &H80

    ' UM800L device data command code
    Private Const DEVICE_DATA_CMD_CODE As Byte = &HDD

    ' Header + CMD code + DATA + CRC16
    Private Const DEVICE_DATA_HEADER_LENGTH As Integer = 2
    ''' <summary>
    ''' The data offset equals the header length, so payload bytes start immediately after the
    ''' 2-byte header in a get frame.
    ''' </summary>
    Private Const DEVICE_DATA_CMD_DATA_OFFSET As Integer = 2


    ' Header + CMD code + DATA + CRC16
    Private Const DEVICE_DATA_SET_HEADER_LENGTH As Integer = 3
    ''' <summary>
    ''' A set frame has a 3-byte header, so its data starts one byte later than in a get frame.
    ''' </summary>
    Private Const DEVICE_DATA_CMD_SET_DATA_OFFSET As Integer = 3

    ''' <summary>
    ''' The unlock key sits at the same offset as get-frame data, directly after the 2-byte header.
    ''' </summary>
    Private Const DEVICE_DATA_CMD_UNLOCK_KEY_OFFSET As Integer = 2


    ' UM800L extra command
    ' Extra command will be sent from UM800L to host. GNetPlus will return extra command data to application
    Private Const UM800L_EXTRA_CMD As Byte = &HEA
#End Region


#End Region
End Class
End Namespace
