' Wraps a native HID I/O library (GHIDIO.dll or GHIDIOx64.dll) in a serial-port-style object with
' PortOpen, Input, Output, InBufferCount, RThreshold and CommEvent, and adds a command layer for
' USB300-type adapters and for GNet text commands framed by STX and CR. createGHIDIO picks the 32-
' or 64-bit binding behind IGHIDIOLib, loads the module through a shared reference-counted handle
' list, and probes which optional exports exist. It then creates the native handle m_hGHID that
' every other member passes down. The native library reports activity through GHIDIOCallBackProc,
' which turns message codes into OnGHIDProc, OnComm and OnDevice events. The blocking command
' methods share m_bIsSendCMD, m_bIsSendCMDToData and m_iBusy, which make the buffer properties and
' the callback stand aside while a reply is collected by polling with DoEvents. Callers set
' CommPort before setting PortOpen to True; opening detects the USB300 command set and configures
' baud and I/O direction.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace CYTEREN.UHF
    <System.Diagnostics.DebuggerNonUserCode()> Public Class GHIDIO

        ''' <summary>
        ''' Name returned by both EnumCommPortEx overloads, whatever index they are given.
        ''' </summary>
        Private Const GHIDIO_NAME As String = "HIDIO"

#Region " HID Command 300 "
        'CMD 2 USB300_SetKeyCode()
        'CMD 3 USB300_SetIODirect()
        Private Const USB300_SERIALTO_HIDEX As Short = 1S
        ''' <summary>
        ''' These short constants act as single-bit masks when SetUSB300IODirect packs the direction
        ''' byte: USB300_SERIALTO_HIDEX (1) keeps bit 0, USB300_PS2TO_KEYBD (1) is shifted to bit 1
        ''' and USB300_HIDEXTO_SERIAL (1) to bit 2. GetUSB300IODirect also tests bit 0 of the device
        ''' reply with USB300_SERIALTO_HIDEX.
        ''' </summary>
        Private Const USB300_SERIALTO_KEYBD As Short = 0S
        Private Const USB300_PS2TO_KEYBD As Short = 1S
        Private Const USB300_PS2TO_HIDEX As Short = 0S

        Private Const USB300_HIDEXTO_SERIAL As Short = 1S
        Private Const USB300_HIDEXTO_PS2 As Short = 0S

        'CMD 4 ghidGetHIDVersion()
        'CMD 5 ghid300GetIODirect()
        Private m_bIsUSB300CmdSetEnabled As Boolean = False
#End Region

#Region " Declare Parameter "

        ''' <summary>
        ''' Reference to the loaded GHIDIO module, created on first need by createGHIDIO or
        ''' IsFunctionSupported. It is used only to probe optional exports with GetProcAddress; the
        ''' actual calls go through the binding held in m_hHIDIOLib.
        ''' </summary>
        Private m_hDLLHandle As GHIDIODLLHandle
        'GHIDIO.DLL Vendor Declare
        Private m_hHIDIOLib As IGHIDIOLib
        ''' <summary>
        ''' Vendor and product IDs passed to the native Create call. IsMyCommPort also formats them
        ''' as four hex digits to recognise device paths.
        ''' </summary>
        Private m_iVendorID As Integer
        Private m_iProductID As Integer
        ''' <summary>
        ''' Defaults used by the parameterless constructor. GHID_DEFAULT_VID is also paired with the
        ''' product IDs below when PortOpen and GetHIDInformation check which device is attached.
        ''' </summary>
        Private Const GHID_DEFAULT_VID As Integer = 5735
        Private Const GHID_DEFAULT_PID As Integer = 5 'GHID USB300

        ''' <summary>
        ''' Product IDs compared with an attached device through DeviceIsUSBID. GHID_ISP_PID enables
        ''' the USB300 command set when the port opens, and both add a label in GetHIDInformation.
        ''' </summary>
        Public Const GHID_ISP_PID As Integer = 21 'ISP
        Public Const GHID_PCR330_PID As Integer = 14 'PCR330

        Private Const GHIDIO_USB_DEVICE_ANY_PID As Integer = &HFFFFFFFF 'USB Any PID!

#Region " GHidIO Message "
        ''' <summary>
        ''' Message codes the native library passes as wParam to the callback. GHIDIOCallBackProc
        ''' matches on the literal numbers, with these names only in its trailing comments, so
        ''' editing a value here does not change the dispatch.
        ''' </summary>
        Private Const GHIDIO_MSG_READ As Integer = 0
        Private Const GHIDIO_MSG_READ_OVER As Integer = 1
        Private Const GHIDIO_MSG_WRITE As Integer = 2
        Private Const GHIDIO_MSG_WRITE_OVER As Integer = 3
        Private Const GHIDIO_MSG_READ_CTRL As Integer = 4
        Private Const GHIDIO_MSG_READ_CTRL_OVER As Integer = 5
        Private Const GHIDIO_MSG_WRITE_CTRL As Integer = 6
        Private Const GHIDIO_MSG_WRITE_CTRL_OVER As Integer = 7
        Private Const GHIDIO_MSG_DEV_ERR_STOP As Integer = 8
        Private Const GHIDIO_MSG_DEV_REMOVE_STOP As Integer = 9
        Private Const GHIDIO_MSG_DEV_INSERT As Integer = 16
        Private Const GHIDIO_MSG_DEV_REMOVE As Integer = 17
        Private Const GHIDIO_MSG_DEV_CLOSE_REMOVE As Integer = 18
        Private Const GHIDIO_MSG_DEV_CTS_CHANGE As Integer = 35
#End Region

        'GHIDIO DLL CallBack Api
        Private m_oGHIDIOCallBackProc As PFGHIDCallBackProc = AddressOf GHIDIOCallBackProc

        ''' <summary>
        ''' Set once createGHIDIO gets past the native Create call without an exception, even if the
        ''' returned handle is zero. The PortOpen setter rebuilds the native object only when this
        ''' is True and m_hGHID is still zero.
        ''' </summary>
        Private m_bIsLoadGHIDDLL As Boolean
        ''' <summary>
        ''' One-shot timer at 50 ms (interval set in the constructor). Setting RThreshold above zero
        ''' starts it, and its Tick handler switches it off again before checking the receive
        ''' threshold.
        ''' </summary>
        Private WithEvents m_oTimerReceive As System.Windows.Forms.Timer = New System.Windows.Forms.Timer
        ''' <summary>
        ''' Native handle from Create; zero until creation succeeds. Members guard with "Nothing
        ''' &lt;&gt; m_hGHID", which for an IntPtr compares against IntPtr.Zero, and fall back to
        ''' the type's default (False, 0 or Nothing) when it is zero.
        ''' </summary>
        Private m_hGHID As IntPtr

        Private m_szPortName As String
        ''' <summary>
        ''' Upper limit on how many bytes Input, DataInput and ControlInput take per read; zero
        ''' means take everything currently buffered.
        ''' </summary>
        Private m_iInputLen As Integer
        Private m_iInputMode As IMSComm.InputModeConstants
        Private m_iCommEvent As IMSComm.CommEventConstants
        ''' <summary>
        ''' True while SendHIDCMD, SendHIDGNetCmd or SendHIDGNetDumpCmd waits for a reply. It makes
        ''' a second command return at once and hides control messages 4 to 7 from OnGHIDProc. It
        ''' also makes InBufferCount, BytesToReadCtrl and ControlInput/ControlOutput leave the
        ''' control buffer to the command loop.
        ''' </summary>
        Private m_bIsSendCMD As Boolean
        ''' <summary>
        ''' True only while a GNet command uses the data channel (control mode off). InBufferCount,
        ''' DataInput, DataOutput and the read notification in the callback then stay away from the
        ''' data buffer, so the reply is not consumed elsewhere.
        ''' </summary>
        Private m_bIsSendCMDToData As Boolean
        ''' <summary>
        ''' Starting reply wait loaded into m_oTimeout by the command methods; exposed through the
        ''' Timeout property.
        ''' </summary>
        Private m_iTimeout As Integer = 1000
        Private m_oTimeout As New Timeout
        ''' <summary>
        ''' Set by CancelHIDCommand. Each command loop clears it before it starts waiting and leaves
        ''' as soon as it is True, so a cancel only affects a wait already in progress, such as one
        ''' running a handler through DoEvents.
        ''' </summary>
        Private m_bIsCancel As Boolean
        ''' <summary>
        ''' Nesting counter rather than a flag. Each command method increments it on entry and
        ''' decrements it on exit, including when it returns early because another command is
        ''' running, so IsBusy stays True through reentrant calls made from DoEvents.
        ''' </summary>
        Private m_iBusy As Integer
        'HIDGNet Spec
        ' baud 9600(default) 00002580
        ' baud 19200 00004B00
        ' baud 38400 00009600
        ' baud 57600 0000E100
        ' baud 115200 0001C200
        Private m_iBaudrate As Integer

        ' RThreshold default 1.
        ' RThreshold is set to 0, which turns off threshold-delivery of events
        Private m_iRThreshold As Integer

        Private m_iSThreshold As Integer
        Private m_bIsRTSEnable As Boolean
        Private m_iHandShaking As IMSComm.HandshakeConstants = IMSComm.HandshakeConstants.comNone
        ''' <summary>
        ''' Sizes remembered for the next open. The PortOpen setter reapplies them through
        ''' InBufferSize and OutBufferSize, whose setters raise anything below 4096 to 4096.
        ''' </summary>
        Private m_iInBufferSize As Integer = 4069
        Private m_iOutBufferSize As Integer = 4096

        ''' <summary>
        ''' I/O direction that the PortOpen setter sends back with SetUSB300IODirect before closing
        ''' a USB300 device. On open they are filled by GetUSB300IODirect and, when that read
        ''' succeeds, replaced by the combination serial-to-keyboard, PS2-to-keyboard,
        ''' HIDEx-to-serial.
        ''' </summary>
        Private m_bSerial As USB300SerialDirectConstants
        Private m_bPS2 As USB300PS2DirectConstants
        Private m_bHIDEx As USB300HIDDirectConstants
        ''' <summary>
        ''' Bit 0x10 of the last GetUSB300IODirect reply; exposed through USB300IsKeyboardExist.
        ''' </summary>
        Private m_bIsKeyboardExist As Boolean

        ''' <summary>
        ''' Capability flags that createGHIDIO fills from the optional exports present in the loaded
        ''' DLL. Each public wrapper further down checks its flag first and returns False or Nothing
        ''' without calling the native side when the export is absent.
        ''' </summary>
        Private m_bIsCanAddNewUSBID As Boolean
        Private m_bIsCanGetUSBInfo As Boolean
        Private m_bIsHIDStandardIOSupported As Boolean
        Private m_bIsCheckDevicesIsChangedSupported As Boolean

        ''' <summary>
        ''' Read-and-clear flag behind IsNewDevicePlugin.
        ''' </summary>
        Private m_bIsNewDevicePlugin As Boolean
        ''' <summary>
        ''' Selects the channel for the mode-neutral members. When True, Read, Write, Input, Output
        ''' and InBufferCount use the native control buffer (ReadCtrl/WriteCtrl) instead of the data
        ''' buffer, and the GNet command methods send and read on it too.
        ''' </summary>
        Private m_bIsHIDControlMode As Boolean
        Private m_bIsResultNAK As Boolean

        ''' <summary>
        ''' Payload limit for USB300 register commands. USB300DiscardBuffer replaces it with the
        ''' first reply byte, and every open resets it to 12. Register transfers move this value
        ''' minus 3 bytes per command, because 3 bytes carry the address and the length.
        ''' </summary>
        Private Const DEFAULT_MAX_CMD_DATA_SIZE As Integer = 12
        Private m_iMaxCommandDataSize As Integer = DEFAULT_MAX_CMD_DATA_SIZE

        ''' <summary>
        ''' These settings are kept only for the serial-style interface; no code in this class reads
        ''' them apart from their own property getters.
        ''' </summary>
        Private m_bIsDTREnable As Boolean
        Private m_bIsEOFEnable As Boolean
        Private m_bIsNullDiscard As Boolean

        ''' <summary>
        ''' Frame delimiters of the GNet commands. The GNet methods write the literal values 2 and
        ''' 13 themselves, so changing these constants does not change the framing.
        ''' </summary>
        Private Const ASC_STX As Byte = 2
        Private Const ASC_CR As Byte = 13

#End Region

        'GHIDIO DLL Handle Api
        Private Declare Ansi Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (<MarshalAs(UnmanagedType.AnsiBStr)> ByVal lpModuleName As String) As IntPtr
        ''' <summary>
        ''' kernel32 entry points that GHIDIODLLHandle uses together with GetModuleHandle to find or
        ''' load the library by full path, release it, and look up exports by name.
        ''' </summary>
        Private Declare Ansi Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (<MarshalAs(UnmanagedType.AnsiBStr)> ByVal lpLibFileName As String) As IntPtr
        Private Declare Ansi Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Boolean
        Private Declare Ansi Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal lpProcName As String) As IntPtr

#Region " GHidIO DLL Declare "

        ''' <summary>
        ''' Kind carried by OnDeviceEventArgs. The callback maps message 16 to DevicePlugin, 17 to
        ''' DeviceRemove, and 8, 9 and 18 to DeviceRemoveClosed.
        ''' </summary>
        Public Enum DeviceEventConstants As Integer
            DeviceRemove = 0
            DevicePlugin = 1
            DeviceRemoveClosed = 2
        End Enum

        ''' <summary>
        ''' Signature of the native callback (stdcall). Each instance keeps its delegate in
        ''' m_oGHIDIOCallBackProc for its whole life. A delegate handed to native code as a function
        ''' pointer must stay referenced, or the garbage collector can reclaim it while the library
        ''' still calls it.
        ''' </summary>
        <UnmanagedFunctionPointer(CallingConvention.StdCall)> Private Delegate Function PFGHIDCallBackProc(ByVal hGHID As IntPtr, ByVal uMsg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As Int32

        ''' <summary>
        ''' Seam between the class and the two native builds. Every native call goes through this
        ''' interface, so createGHIDIO picks GHIDIOLib or GHIDIOLibx64 once and the rest of the
        ''' class does not depend on bitness. The optional start and size arguments default to 0,
        ''' because Nothing for an Int32 is 0.
        ''' </summary>
        Private Interface IGHIDIOLib

            Function Create( _
                ByVal dwVendorID As Int32, _
                ByVal dwProductID As Int32) As IntPtr

            Sub Destroy( _
                ByVal hGHID As IntPtr)

            Function NumberOfDevice( _
                ByVal hGHID As IntPtr) As Int32

            Function EnumDevice( _
                ByVal hGHID As IntPtr, _
                ByVal dwIndex As Int32) As String

            Function EnumDeviceName( _
                ByVal hGHID As IntPtr, _
                ByVal dwIndex As Int32) As String

            Function IsOpen( _
                ByVal hGHID As IntPtr) As Boolean

            Function Open( _
                ByVal hGHID As IntPtr, _
                ByVal szDevice As String) As Boolean

            Sub Close( _
                ByVal hGHID As IntPtr)

            Function Write( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Boolean

            Function BytesToWrite( _
                ByVal hGHID As IntPtr) As Int32

            Sub DiscardWriteBuffer( _
                ByVal hGHID As IntPtr)

            Sub SetWriteBufferSize( _
                ByVal hGHID As IntPtr, _
                ByVal dwSize As Int32)

            Function GetWriteBufferSize( _
                ByVal hGHID As IntPtr) As Int32

            ''' <summary>
            ''' Unlike Write, which reports only success, Read returns the number of bytes placed in
            ''' the buffer; callers treat 0 as nothing read.
            ''' </summary>
            Function Read( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Int32

            Function BytesToRead( _
                ByVal hGHID As IntPtr) As Int32

            Sub DiscardReadBuffer( _
                ByVal hGHID As IntPtr)

            Sub SetReadBufferSize( _
                ByVal hGHID As IntPtr, _
                ByVal dwSize As Int32)

            Function GetReadBufferSize( _
                ByVal hGHID As IntPtr) As Int32

            Function WriteCtrl( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Boolean

            Function BytesToWriteCtrl( _
                ByVal hGHID As IntPtr) As Int32

            Sub DiscardWriteCtrlBuffer( _
                ByVal hGHID As IntPtr)

            Function ReadCtrl( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Int32

            Function BytesToReadCtrl( _
                ByVal hGHID As IntPtr) As Int32

            Sub DiscardReadCtrlBuffer( _
                ByVal hGHID As IntPtr)

            Function GetScanTiming( _
                ByVal hGHID As IntPtr) As Int32

            Sub SetScanTiming( _
                ByVal hGHID As IntPtr, _
                ByVal dwTiming As Int32)

            Function GetRequestTimeout( _
                ByVal hGHID As IntPtr) As Int32

            Sub SetRequestTimeout( _
                ByVal hGHID As IntPtr, _
                ByVal dwTimeout As Int32)

            Sub SetCallBackWnd( _
                ByVal hGHID As IntPtr, _
                ByVal hWnd As Int32, _
                ByVal uMsg As Int32)

            Sub SetCallBackProc( _
                ByVal hGHID As IntPtr, _
                ByVal pWndProc As PFGHIDCallBackProc, _
                ByVal dwParam As Int32)

            Function GetEvent( _
                ByVal hGHID As IntPtr, _
                ByRef lParam As Int32) As Int32

            Function GetParamString( _
                ByVal hGHID As IntPtr) As String

            Function GetDevicePrefix( _
                ByVal hGHID As IntPtr) As String

            Sub SetDevicePrefix( _
                ByVal hGHID As IntPtr, _
                ByVal szPrefix As String)

            Function GetBreak( _
                ByVal hGHID As IntPtr) As Boolean

            Sub SetBreak( _
                ByVal hGHID As IntPtr, _
                ByVal bIsBreak As Boolean)

            Function GetCTSHolding( _
                ByVal hGHID As IntPtr) As Boolean

            Function GetAsyncIO( _
                ByVal hGHID As IntPtr) As Boolean

            Sub SetAsyncIO( _
                ByVal hGHID As IntPtr, _
                ByVal bIsAsyncIO As Boolean)

            Function AddNewUSBID( _
                ByVal hGHID As IntPtr, _
                ByVal dwVendorID As Int32, _
                ByVal dwProductID As Int32) As Boolean

            Function DeviceIsUSBID( _
                ByVal hGHID As IntPtr, _
                ByVal szDevice As String, _
                ByVal dwVendorID As Int32, _
                ByVal dwProductID As Int32) As Boolean

            Function GetDeviceUSBID( _
                ByVal hGHID As IntPtr, _
                ByVal szDevice As String, _
                ByRef pdwVendorID As Int32, _
                ByRef pdwProductID As Int32) As Boolean

            Function GetDeviceManufacturer( _
                ByVal hGHID As IntPtr, _
                ByVal szDevice As String) As String

            Function GetDeviceProduct( _
                ByVal hGHID As IntPtr, _
                ByVal szDevice As String) As String

            Function GetDeviceSerialNumber( _
                ByVal hGHID As IntPtr, _
                ByVal szDevice As String) As String

            Function GetInputReport( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Boolean

            Function SetOutputReport( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Boolean

            Function GetFeature( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Boolean

            Function SetFeature( _
                ByVal hGHID As IntPtr, _
                ByRef bBuffer() As Byte, _
                Optional ByVal dwStart As Int32 = Nothing, _
                Optional ByVal dwSize As Int32 = Nothing) As Boolean

            Function GetNumberInputBuffers( _
                ByVal hGHID As IntPtr, _
                ByRef pdwNumberOfBuffer As Int32) As Boolean

            Function SetNumberInputBuffers( _
                ByVal hGHID As IntPtr, _
                ByVal dwNumberOfBuffer As Int32) As Boolean

            Function GetIndexedString( _
                ByVal hGHID As IntPtr, _
                ByVal dwStringIndex As Int32) As String

            Function FlushQueue( _
                ByVal hGHID As IntPtr) As Boolean

            Function CheckDevicesIsChanged( _
                ByVal hGHID As IntPtr, _
                ByVal bRaiseDeviceEvent As Boolean) As Boolean

            Function IsHIDIOReady( _
                ByVal hGHID As IntPtr) As Boolean

        End Interface

        ''' <summary>
        ''' 32-bit binding to GHIDIO.dll. String results are marshalled directly as AnsiBStr, so the
        ''' marshaller converts and releases them, and every member just forwards its arguments.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> Private Class GHIDIOLib
            Implements IGHIDIOLib

            Private Declare Ansi Function ghidCreate Lib "GHIDIO.dll" (ByVal dwVendorID As Int32, ByVal dwProductID As Int32) As IntPtr
            Private Declare Ansi Sub ghidDestroy Lib "GHIDIO.dll" (ByVal hGHID As IntPtr)
            Private Declare Ansi Function ghidNumberOfDevice Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Function ghidEnumDevice Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwIndex As Int32) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Function ghidEnumDeviceName Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwIndex As Int32) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Function ghidIsOpen Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Function ghidOpen Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As Boolean
            Private Declare Ansi Sub ghidClose Lib "GHIDIO.dll" (ByVal hGHID As IntPtr)

            ''' <summary>
            ''' Buffers for the buffered read and write calls travel ByRef as COM SAFEARRAYs of
            ''' unsigned bytes, so the native side sees the array bounds as well as the start and
            ''' size arguments.
            ''' </summary>
            Private Declare Ansi Function ghidWrite Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidBytesToWrite Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardWriteBuffer Lib "GHIDIO.dll" (ByVal hGHID As IntPtr)
            Private Declare Ansi Sub ghidSetWriteBufferSize Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwSize As Int32)
            Private Declare Ansi Function ghidGetWriteBufferSize Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32

            Private Declare Ansi Function ghidRead Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Int32
            Private Declare Ansi Function ghidBytesToRead Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardReadBuffer Lib "GHIDIO.dll" (ByVal hGHID As IntPtr)
            Private Declare Ansi Sub ghidSetReadBufferSize Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwSize As Int32)
            Private Declare Ansi Function ghidGetReadBufferSize Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32

            Private Declare Ansi Function ghidWriteCtrl Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidBytesToWriteCtrl Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardWriteCtrlBuffer Lib "GHIDIO.dll" (ByVal hGHID As IntPtr)

            Private Declare Ansi Function ghidReadCtrl Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Int32
            Private Declare Ansi Function ghidBytesToReadCtrl Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardReadCtrlBuffer Lib "GHIDIO.dll" (ByVal hGHID As IntPtr)

            Private Declare Ansi Function ghidGetScanTiming Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidSetScanTiming Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwTiming As Int32)
            Private Declare Ansi Function ghidGetRequestTimeout Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidSetRequestTimeout Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwTimeout As Int32)
            Private Declare Ansi Sub ghidSetCallBackWnd Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal hWnd As Int32, ByVal uMsg As Int32)
            Private Declare Ansi Sub ghidSetCallBackProc Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal pWndProc As PFGHIDCallBackProc, ByVal dwParam As Int32)
            Private Declare Ansi Function ghidGetEvent Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByRef lParam As Int32) As Int32
            Private Declare Ansi Function ghidGetParamString Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Function ghidGetDevicePrefix Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Sub ghidSetDevicePrefix Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szPrefix As String)
            Private Declare Ansi Function ghidGetBreak Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Sub ghidSetBreak Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal bIsBreak As Boolean)
            Private Declare Ansi Function ghidGetCTSHolding Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Function ghidGetAsyncIO Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Sub ghidSetAsyncIO Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal bIsAsyncIO As Boolean)

            Private Declare Ansi Function ghidAddNewUSBID Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwVendorID As Int32, ByVal dwProductID As Int32) As Boolean
            Private Declare Ansi Function ghidDeviceIsUSBID Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String, ByVal dwVendorID As Int32, ByVal dwProductID As Int32) As Boolean
            Private Declare Ansi Function ghidGetDeviceUSBID Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String, ByRef pdwVendorID As Int32, ByRef pdwProductID As Int32) As Boolean
            Private Declare Ansi Function ghidGetDeviceManufacturer Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Function ghidGetDeviceProduct Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Function ghidGetDeviceSerialNumber Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As <MarshalAs(UnmanagedType.AnsiBStr)> String

            Private Declare Ansi Function ghidGetInputReport Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidSetOutputReport Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidGetFeature Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidSetFeature Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidGetNumberInputBuffers Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByRef pdwNumberOfBuffer As Int32) As Boolean
            Private Declare Ansi Function ghidSetNumberInputBuffers Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwNumberOfBuffer As Int32) As Boolean
            Private Declare Ansi Function ghidGetIndexedString Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal dwStringIndex As Int32) As <MarshalAs(UnmanagedType.AnsiBStr)> String
            Private Declare Ansi Function ghidFlushQueue Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Function ghidCheckDevicesIsChanged Lib "GHIDIO.dll" (ByVal hGHID As IntPtr, ByVal bRaiseDeviceEvent As Boolean) As Boolean
            Private Declare Ansi Function ghidIsHIDIOReady Lib "GHIDIO.dll" (ByVal hGHID As IntPtr) As Boolean

            Function Create(ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As System.IntPtr Implements IGHIDIOLib.Create
                Return ghidCreate( _
                    dwVendorID, _
                    dwProductID)
            End Function

            Sub Destroy(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.Destroy
                ghidDestroy( _
                    hGHID)
            End Sub

            Function NumberOfDevice(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.NumberOfDevice
                Return ghidNumberOfDevice( _
                    hGHID)
            End Function

            Function EnumDevice(ByVal hGHID As System.IntPtr, ByVal dwIndex As Integer) As String Implements IGHIDIOLib.EnumDevice
                Return ghidEnumDevice( _
                    hGHID, _
                    dwIndex)
            End Function

            Function EnumDeviceName(ByVal hGHID As System.IntPtr, ByVal dwIndex As Integer) As String Implements IGHIDIOLib.EnumDeviceName
                Return ghidEnumDeviceName( _
                    hGHID, _
                    dwIndex)
            End Function

            Function IsOpen(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.IsOpen
                Return ghidIsOpen( _
                    hGHID)
            End Function

            Function Open(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As Boolean Implements IGHIDIOLib.Open
                Return ghidOpen( _
                    hGHID, _
                    szDevice)
            End Function

            Sub Close(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.Close
                ghidClose( _
                    hGHID)
            End Sub

            Function Write(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.Write
                Return ghidWrite(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function BytesToWrite(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToWrite
                Return ghidBytesToWrite( _
                    hGHID)
            End Function

            Sub DiscardWriteBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardWriteBuffer
                ghidDiscardWriteBuffer( _
                    hGHID)
            End Sub

            Sub SetWriteBufferSize(ByVal hGHID As System.IntPtr, ByVal dwSize As Integer) Implements IGHIDIOLib.SetWriteBufferSize
                ghidSetWriteBufferSize( _
                    hGHID, _
                    dwSize)
            End Sub

            Function GetWriteBufferSize(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetWriteBufferSize
                Return ghidGetWriteBufferSize( _
                    hGHID)
            End Function

            Function Read(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Integer Implements IGHIDIOLib.Read
                Return ghidRead(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function BytesToRead(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToRead
                Return ghidBytesToRead( _
                    hGHID)
            End Function

            Sub DiscardReadBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardReadBuffer
                ghidDiscardReadBuffer( _
                    hGHID)
            End Sub

            Sub SetReadBufferSize(ByVal hGHID As System.IntPtr, ByVal dwSize As Integer) Implements IGHIDIOLib.SetReadBufferSize
                ghidSetReadBufferSize( _
                    hGHID, _
                    dwSize)
            End Sub

            Function GetReadBufferSize(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetReadBufferSize
                Return ghidGetReadBufferSize( _
                    hGHID)
            End Function

            Function WriteCtrl(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.WriteCtrl
                Return ghidWriteCtrl(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function BytesToWriteCtrl(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToWriteCtrl
                Return ghidBytesToWriteCtrl( _
                    hGHID)
            End Function

            Sub DiscardWriteCtrlBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardWriteCtrlBuffer
                ghidDiscardWriteCtrlBuffer( _
                    hGHID)
            End Sub

            Function ReadCtrl(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Integer Implements IGHIDIOLib.ReadCtrl
                Return ghidReadCtrl(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function BytesToReadCtrl(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToReadCtrl
                Return ghidBytesToReadCtrl( _
                    hGHID)
            End Function

            Sub DiscardReadCtrlBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardReadCtrlBuffer
                ghidDiscardReadCtrlBuffer( _
                    hGHID)
            End Sub

            Function GetScanTiming(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetScanTiming
                Return ghidGetScanTiming( _
                    hGHID)
            End Function

            Sub SetScanTiming(ByVal hGHID As System.IntPtr, ByVal dwTiming As Integer) Implements IGHIDIOLib.SetScanTiming
                ghidSetScanTiming( _
                    hGHID, _
                    dwTiming)
            End Sub

            Function GetRequestTimeout(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetRequestTimeout
                Return ghidGetRequestTimeout( _
                    hGHID)
            End Function

            Sub SetRequestTimeout(ByVal hGHID As System.IntPtr, ByVal dwTimeout As Integer) Implements IGHIDIOLib.SetRequestTimeout
                ghidSetRequestTimeout( _
                    hGHID, _
                    dwTimeout)
            End Sub

            Sub SetCallBackWnd(ByVal hGHID As System.IntPtr, ByVal hWnd As Integer, ByVal uMsg As Integer) Implements IGHIDIOLib.SetCallBackWnd
                ghidSetCallBackWnd( _
                    hGHID, _
                    hWnd, _
                    uMsg)
            End Sub

            Sub SetCallBackProc(ByVal hGHID As System.IntPtr, ByVal pWndProc As PFGHIDCallBackProc, ByVal dwParam As Integer) Implements IGHIDIOLib.SetCallBackProc
                ghidSetCallBackProc( _
                    hGHID, _
                    pWndProc, _
                    dwParam)
            End Sub

            Function GetEvent(ByVal hGHID As System.IntPtr, ByRef lParam As Integer) As Integer Implements IGHIDIOLib.GetEvent
                Return ghidGetEvent( _
                    hGHID, _
                    lParam)
            End Function

            Function GetParamString(ByVal hGHID As System.IntPtr) As String Implements IGHIDIOLib.GetParamString
                Return ghidGetParamString( _
                    hGHID)
            End Function

            Function GetDevicePrefix(ByVal hGHID As System.IntPtr) As String Implements IGHIDIOLib.GetDevicePrefix
                Return ghidGetDevicePrefix( _
                    hGHID)
            End Function

            Sub SetDevicePrefix(ByVal hGHID As System.IntPtr, ByVal szPrefix As String) Implements IGHIDIOLib.SetDevicePrefix
                ghidSetDevicePrefix( _
                    hGHID, _
                    szPrefix)
            End Sub

            Function GetBreak(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.GetBreak
                Return ghidGetBreak( _
                    hGHID)
            End Function

            Sub SetBreak(ByVal hGHID As System.IntPtr, ByVal bIsBreak As Boolean) Implements IGHIDIOLib.SetBreak
                ghidSetBreak( _
                    hGHID, _
                    bIsBreak)
            End Sub

            Function GetCTSHolding(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.GetCTSHolding
                Return ghidGetCTSHolding( _
                    hGHID)
            End Function

            Function GetAsyncIO(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.GetAsyncIO
                Return ghidGetAsyncIO( _
                    hGHID)
            End Function

            Sub SetAsyncIO(ByVal hGHID As System.IntPtr, ByVal bIsAsyncIO As Boolean) Implements IGHIDIOLib.SetAsyncIO
                ghidSetAsyncIO( _
                    hGHID, _
                    bIsAsyncIO)
            End Sub

            Function AddNewUSBID(ByVal hGHID As System.IntPtr, ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Boolean Implements IGHIDIOLib.AddNewUSBID
                Return ghidAddNewUSBID( _
                    hGHID, _
                    dwVendorID, _
                    dwProductID)
            End Function

            Function DeviceIsUSBID(ByVal hGHID As System.IntPtr, ByVal szDevice As String, ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Boolean Implements IGHIDIOLib.DeviceIsUSBID
                Return ghidDeviceIsUSBID( _
                    hGHID, _
                    szDevice, _
                    dwVendorID, _
                    dwProductID)
            End Function

            Function GetDeviceUSBID(ByVal hGHID As System.IntPtr, ByVal szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean Implements IGHIDIOLib.GetDeviceUSBID
                Return ghidGetDeviceUSBID( _
                    hGHID, _
                    szDevice, _
                    pdwVendorID, _
                    pdwProductID)
            End Function

            Function GetDeviceManufacturer(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As String Implements IGHIDIOLib.GetDeviceManufacturer
                Return ghidGetDeviceManufacturer( _
                    hGHID, _
                    szDevice)
            End Function

            Function GetDeviceProduct(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As String Implements IGHIDIOLib.GetDeviceProduct
                Return ghidGetDeviceProduct( _
                    hGHID, _
                    szDevice)
            End Function

            Function GetDeviceSerialNumber(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As String Implements IGHIDIOLib.GetDeviceSerialNumber
                Return ghidGetDeviceSerialNumber( _
                    hGHID, _
                    szDevice)
            End Function

            Function GetInputReport(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.GetInputReport
                Return ghidGetInputReport(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function SetOutputReport(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.SetOutputReport
                Return ghidSetOutputReport(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function GetFeature(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.GetFeature
                Return ghidGetFeature(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function SetFeature(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.SetFeature
                Return ghidSetFeature(hGHID, bBuffer, dwStart, dwSize)
            End Function

            Function GetNumberInputBuffers(ByVal hGHID As System.IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.GetNumberInputBuffers
                Return ghidGetNumberInputBuffers( _
                    hGHID, _
                    pdwNumberOfBuffer)
            End Function

            Function SetNumberInputBuffers(ByVal hGHID As System.IntPtr, ByVal dwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.SetNumberInputBuffers
                Return ghidSetNumberInputBuffers( _
                    hGHID, _
                    dwNumberOfBuffer)
            End Function

            Function GetIndexedString(ByVal hGHID As System.IntPtr, ByVal dwStringIndex As Integer) As String Implements IGHIDIOLib.GetIndexedString
                Return ghidGetIndexedString( _
                    hGHID, _
                    dwStringIndex)
            End Function

            Function FlushQueue(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.FlushQueue
                Return ghidFlushQueue( _
                    hGHID)
            End Function

            Function CheckDevicesIsChanged(ByVal hGHID As System.IntPtr, ByVal bRaiseDeviceEvent As Boolean) As Boolean Implements IGHIDIOLib.CheckDevicesIsChanged
                Return ghidCheckDevicesIsChanged( _
                    hGHID, _
                    bRaiseDeviceEvent)
            End Function

            Function IsHIDIOReady(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.IsHIDIOReady
                Return ghidIsHIDIOReady( _
                    hGHID)
            End Function
        End Class

        ''' <summary>
        ''' 64-bit binding to GHIDIOx64.dll. The declarations match GHIDIOLib except that string
        ''' results come back as a raw IntPtr. Every string-returning wrapper here must therefore
        ''' route the pointer through PtrToStringAnsi, which converts it and frees it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> Private Class GHIDIOLibx64
            Implements IGHIDIOLib

            Private Declare Ansi Function ghidCreate Lib "GHIDIOx64.dll" (ByVal dwVendorID As Int32, ByVal dwProductID As Int32) As IntPtr
            Private Declare Ansi Sub ghidDestroy Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr)
            Private Declare Ansi Function ghidNumberOfDevice Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Function ghidEnumDevice Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwIndex As Int32) As IntPtr
            Private Declare Ansi Function ghidEnumDeviceName Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwIndex As Int32) As IntPtr
            Private Declare Ansi Function ghidIsOpen Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Function ghidOpen Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As Boolean
            Private Declare Ansi Sub ghidClose Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr)

            Private Declare Ansi Function ghidWrite Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidBytesToWrite Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardWriteBuffer Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr)
            Private Declare Ansi Sub ghidSetWriteBufferSize Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwSize As Int32)
            Private Declare Ansi Function ghidGetWriteBufferSize Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32

            Private Declare Ansi Function ghidRead Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Int32
            Private Declare Ansi Function ghidBytesToRead Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardReadBuffer Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr)
            Private Declare Ansi Sub ghidSetReadBufferSize Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwSize As Int32)
            Private Declare Ansi Function ghidGetReadBufferSize Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32

            Private Declare Ansi Function ghidWriteCtrl Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidBytesToWriteCtrl Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardWriteCtrlBuffer Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr)

            Private Declare Ansi Function ghidReadCtrl Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UI1)> ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Int32
            Private Declare Ansi Function ghidBytesToReadCtrl Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidDiscardReadCtrlBuffer Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr)

            Private Declare Ansi Function ghidGetScanTiming Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidSetScanTiming Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwTiming As Int32)
            Private Declare Ansi Function ghidGetRequestTimeout Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Int32
            Private Declare Ansi Sub ghidSetRequestTimeout Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwTimeout As Int32)
            Private Declare Ansi Sub ghidSetCallBackWnd Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal hWnd As Int32, ByVal uMsg As Int32)
            Private Declare Ansi Sub ghidSetCallBackProc Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal pWndProc As PFGHIDCallBackProc, ByVal dwParam As Int32)
            Private Declare Ansi Function ghidGetEvent Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByRef lParam As Int32) As Int32
            Private Declare Ansi Function ghidGetParamString Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As IntPtr
            Private Declare Ansi Function ghidGetDevicePrefix Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As IntPtr
            Private Declare Ansi Sub ghidSetDevicePrefix Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szPrefix As String)
            Private Declare Ansi Function ghidGetBreak Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Sub ghidSetBreak Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal bIsBreak As Boolean)
            Private Declare Ansi Function ghidGetCTSHolding Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Function ghidGetAsyncIO Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Sub ghidSetAsyncIO Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal bIsAsyncIO As Boolean)

            Private Declare Ansi Function ghidAddNewUSBID Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwVendorID As Int32, ByVal dwProductID As Int32) As Boolean
            Private Declare Ansi Function ghidDeviceIsUSBID Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String, ByVal dwVendorID As Int32, ByVal dwProductID As Int32) As Boolean
            Private Declare Ansi Function ghidGetDeviceUSBID Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String, ByRef pdwVendorID As Int32, ByRef pdwProductID As Int32) As Boolean
            Private Declare Ansi Function ghidGetDeviceManufacturer Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As IntPtr
            Private Declare Ansi Function ghidGetDeviceProduct Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As IntPtr
            Private Declare Ansi Function ghidGetDeviceSerialNumber Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, <MarshalAs(UnmanagedType.AnsiBStr)> ByVal szDevice As String) As IntPtr

            Private Declare Ansi Function ghidGetInputReport Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidSetOutputReport Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidGetFeature Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidSetFeature Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByRef bBuffer As Byte(), Optional ByVal dwStart As Int32 = Nothing, Optional ByVal dwSize As Int32 = Nothing) As Boolean
            Private Declare Ansi Function ghidGetNumberInputBuffers Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByRef pdwNumberOfBuffer As Int32) As Boolean
            Private Declare Ansi Function ghidSetNumberInputBuffers Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwNumberOfBuffer As Int32) As Boolean
            Private Declare Ansi Function ghidGetIndexedString Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal dwStringIndex As Int32) As IntPtr
            Private Declare Ansi Function ghidFlushQueue Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Boolean
            Private Declare Ansi Function ghidCheckDevicesIsChanged Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr, ByVal bRaiseDeviceEvent As Boolean) As Boolean
            Private Declare Ansi Function ghidIsHIDIOReady Lib "GHIDIOx64.dll" (ByVal hGHID As IntPtr) As Boolean

            ''' <summary>
            ''' Copies the returned pointer as a null-terminated ANSI string and then frees it with
            ''' FreeBSTR, treating the native result as a BSTR that this side owns.
            ''' Marshal.PtrToStringAnsi gives Nothing for a zero pointer.
            ''' </summary>
            Private Shared Function PtrToStringAnsi(ByVal pBSTR As IntPtr) As String
                PtrToStringAnsi = Marshal.PtrToStringAnsi(pBSTR)
                Marshal.FreeBSTR(pBSTR)
            End Function

            Function Create(ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As System.IntPtr Implements IGHIDIOLib.Create
                Return ghidCreate( _
                    dwVendorID, _
                    dwProductID)
            End Function

            Sub Destroy(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.Destroy
                ghidDestroy( _
                    hGHID)
            End Sub

            Function NumberOfDevice(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.NumberOfDevice
                Return ghidNumberOfDevice( _
                    hGHID)
            End Function

            Function EnumDevice(ByVal hGHID As System.IntPtr, ByVal dwIndex As Integer) As String Implements IGHIDIOLib.EnumDevice
                Return PtrToStringAnsi(ghidEnumDevice( _
                    hGHID, _
                    dwIndex))
            End Function

            Function EnumDeviceName(ByVal hGHID As System.IntPtr, ByVal dwIndex As Integer) As String Implements IGHIDIOLib.EnumDeviceName
                Return PtrToStringAnsi(ghidEnumDeviceName( _
                    hGHID, _
                    dwIndex))
            End Function

            Function IsOpen(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.IsOpen
                Return ghidIsOpen( _
                    hGHID)
            End Function

            Function Open(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As Boolean Implements IGHIDIOLib.Open
                Return ghidOpen( _
                    hGHID, _
                    szDevice)
            End Function

            Sub Close(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.Close
                ghidClose( _
                    hGHID)
            End Sub

            Function Write(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.Write
                Return ghidWrite( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function BytesToWrite(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToWrite
                Return ghidBytesToWrite( _
                    hGHID)
            End Function

            Sub DiscardWriteBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardWriteBuffer
                ghidDiscardWriteBuffer( _
                    hGHID)
            End Sub

            Sub SetWriteBufferSize(ByVal hGHID As System.IntPtr, ByVal dwSize As Integer) Implements IGHIDIOLib.SetWriteBufferSize
                ghidSetWriteBufferSize( _
                    hGHID, _
                    dwSize)
            End Sub

            Function GetWriteBufferSize(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetWriteBufferSize
                Return ghidGetWriteBufferSize( _
                    hGHID)
            End Function

            Function Read(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Integer Implements IGHIDIOLib.Read
                Return ghidRead( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function BytesToRead(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToRead
                Return ghidBytesToRead( _
                    hGHID)
            End Function

            Sub DiscardReadBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardReadBuffer
                ghidDiscardReadBuffer( _
                    hGHID)
            End Sub

            Sub SetReadBufferSize(ByVal hGHID As System.IntPtr, ByVal dwSize As Integer) Implements IGHIDIOLib.SetReadBufferSize
                ghidSetReadBufferSize( _
                    hGHID, _
                    dwSize)
            End Sub

            Function GetReadBufferSize(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetReadBufferSize
                Return ghidGetReadBufferSize( _
                    hGHID)
            End Function

            Function WriteCtrl(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.WriteCtrl
                Return ghidWriteCtrl( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function BytesToWriteCtrl(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToWriteCtrl
                Return ghidBytesToWriteCtrl( _
                    hGHID)
            End Function

            Sub DiscardWriteCtrlBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardWriteCtrlBuffer
                ghidDiscardWriteCtrlBuffer( _
                    hGHID)
            End Sub

            Function ReadCtrl(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Integer Implements IGHIDIOLib.ReadCtrl
                Return ghidReadCtrl( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function BytesToReadCtrl(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.BytesToReadCtrl
                Return ghidBytesToReadCtrl( _
                    hGHID)
            End Function

            Sub DiscardReadCtrlBuffer(ByVal hGHID As System.IntPtr) Implements IGHIDIOLib.DiscardReadCtrlBuffer
                ghidDiscardReadCtrlBuffer( _
                    hGHID)
            End Sub

            Function GetScanTiming(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetScanTiming
                Return ghidGetScanTiming( _
                    hGHID)
            End Function

            Sub SetScanTiming(ByVal hGHID As System.IntPtr, ByVal dwTiming As Integer) Implements IGHIDIOLib.SetScanTiming
                ghidSetScanTiming( _
                    hGHID, _
                    dwTiming)
            End Sub

            Function GetRequestTimeout(ByVal hGHID As System.IntPtr) As Integer Implements IGHIDIOLib.GetRequestTimeout
                Return ghidGetRequestTimeout( _
                    hGHID)
            End Function

            Sub SetRequestTimeout(ByVal hGHID As System.IntPtr, ByVal dwTimeout As Integer) Implements IGHIDIOLib.SetRequestTimeout
                ghidSetRequestTimeout( _
                    hGHID, _
                    dwTimeout)
            End Sub

            Sub SetCallBackWnd(ByVal hGHID As System.IntPtr, ByVal hWnd As Integer, ByVal uMsg As Integer) Implements IGHIDIOLib.SetCallBackWnd
                ghidSetCallBackWnd( _
                    hGHID, _
                    hWnd, _
                    uMsg)
            End Sub

            Sub SetCallBackProc(ByVal hGHID As System.IntPtr, ByVal pWndProc As PFGHIDCallBackProc, ByVal dwParam As Integer) Implements IGHIDIOLib.SetCallBackProc
                ghidSetCallBackProc( _
                    hGHID, _
                    pWndProc, _
                    dwParam)
            End Sub

            Function GetEvent(ByVal hGHID As System.IntPtr, ByRef lParam As Integer) As Integer Implements IGHIDIOLib.GetEvent
                Return ghidGetEvent( _
                    hGHID, _
                    lParam)
            End Function

            Function GetParamString(ByVal hGHID As System.IntPtr) As String Implements IGHIDIOLib.GetParamString
                Return PtrToStringAnsi(ghidGetParamString( _
                    hGHID))
            End Function

            Function GetDevicePrefix(ByVal hGHID As System.IntPtr) As String Implements IGHIDIOLib.GetDevicePrefix
                Return PtrToStringAnsi(ghidGetDevicePrefix( _
                    hGHID))
            End Function

            Sub SetDevicePrefix(ByVal hGHID As System.IntPtr, ByVal szPrefix As String) Implements IGHIDIOLib.SetDevicePrefix
                ghidSetDevicePrefix( _
                    hGHID, _
                    szPrefix)
            End Sub

            Function GetBreak(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.GetBreak
                Return ghidGetBreak( _
                    hGHID)
            End Function

            Sub SetBreak(ByVal hGHID As System.IntPtr, ByVal bIsBreak As Boolean) Implements IGHIDIOLib.SetBreak
                ghidSetBreak( _
                    hGHID, _
                    bIsBreak)
            End Sub

            Function GetCTSHolding(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.GetCTSHolding
                Return ghidGetCTSHolding( _
                    hGHID)
            End Function

            Function GetAsyncIO(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.GetAsyncIO
                Return ghidGetAsyncIO( _
                    hGHID)
            End Function

            Sub SetAsyncIO(ByVal hGHID As System.IntPtr, ByVal bIsAsyncIO As Boolean) Implements IGHIDIOLib.SetAsyncIO
                ghidSetAsyncIO( _
                    hGHID, _
                    bIsAsyncIO)
            End Sub

            Function AddNewUSBID(ByVal hGHID As System.IntPtr, ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Boolean Implements IGHIDIOLib.AddNewUSBID
                Return ghidAddNewUSBID( _
                    hGHID, _
                    dwVendorID, _
                    dwProductID)
            End Function

            Function DeviceIsUSBID(ByVal hGHID As System.IntPtr, ByVal szDevice As String, ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Boolean Implements IGHIDIOLib.DeviceIsUSBID
                Return ghidDeviceIsUSBID( _
                    hGHID, _
                    szDevice, _
                    dwVendorID, _
                    dwProductID)
            End Function

            Function GetDeviceUSBID(ByVal hGHID As System.IntPtr, ByVal szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean Implements IGHIDIOLib.GetDeviceUSBID
                Return ghidGetDeviceUSBID( _
                    hGHID, _
                    szDevice, _
                    pdwVendorID, _
                    pdwProductID)
            End Function

            Function GetDeviceManufacturer(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As String Implements IGHIDIOLib.GetDeviceManufacturer
                Return PtrToStringAnsi(ghidGetDeviceManufacturer( _
                    hGHID, _
                    szDevice))
            End Function

            Function GetDeviceProduct(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As String Implements IGHIDIOLib.GetDeviceProduct
                Return PtrToStringAnsi(ghidGetDeviceProduct( _
                    hGHID, _
                    szDevice))
            End Function

            Function GetDeviceSerialNumber(ByVal hGHID As System.IntPtr, ByVal szDevice As String) As String Implements IGHIDIOLib.GetDeviceSerialNumber
                Return PtrToStringAnsi(ghidGetDeviceSerialNumber( _
                    hGHID, _
                    szDevice))
            End Function

            Function GetInputReport(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.GetInputReport
                Return ghidGetInputReport( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function SetOutputReport(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.SetOutputReport
                Return ghidSetOutputReport( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function GetFeature(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.GetFeature
                Return ghidGetFeature( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function SetFeature(ByVal hGHID As System.IntPtr, ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = Nothing, Optional ByVal dwSize As Integer = Nothing) As Boolean Implements IGHIDIOLib.SetFeature
                Return ghidSetFeature( _
                    hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End Function

            Function GetNumberInputBuffers(ByVal hGHID As System.IntPtr, ByRef pdwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.GetNumberInputBuffers
                Return ghidGetNumberInputBuffers( _
                    hGHID, _
                    pdwNumberOfBuffer)
            End Function

            Function SetNumberInputBuffers(ByVal hGHID As System.IntPtr, ByVal dwNumberOfBuffer As Integer) As Boolean Implements IGHIDIOLib.SetNumberInputBuffers
                Return ghidSetNumberInputBuffers( _
                    hGHID, _
                    dwNumberOfBuffer)
            End Function

            Function GetIndexedString(ByVal hGHID As System.IntPtr, ByVal dwStringIndex As Integer) As String Implements IGHIDIOLib.GetIndexedString
                Return PtrToStringAnsi(ghidGetIndexedString( _
                    hGHID, _
                    dwStringIndex))
            End Function

            Function FlushQueue(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.FlushQueue
                Return ghidFlushQueue( _
                    hGHID)
            End Function

            Function CheckDevicesIsChanged(ByVal hGHID As System.IntPtr, ByVal bRaiseDeviceEvent As Boolean) As Boolean Implements IGHIDIOLib.CheckDevicesIsChanged
                Return ghidCheckDevicesIsChanged( _
                    hGHID, _
                    bRaiseDeviceEvent)
            End Function

            Function IsHIDIOReady(ByVal hGHID As System.IntPtr) As Boolean Implements IGHIDIOLib.IsHIDIOReady
                Return ghidIsHIDIOReady( _
                    hGHID)
            End Function
        End Class

        ''' <summary>
        ''' Raw callback data passed to OnGHIDProc: wParam is the message code and lParam the native
        ''' parameter, both unchanged.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode(), ProgId("OnGHIDProcEventArgs_NET.OnGHIDProcEventArgs"), System.Diagnostics.DebuggerDisplay("wParam: {wParam}")> Public NotInheritable Class OnGHIDProcEventArgs : Inherits EventArgs
            Public ReadOnly wParam As Int32
            Public ReadOnly lParam As IntPtr
            Public Sub New(ByVal wParam As Int32, ByVal lParam As IntPtr)
                Me.wParam = wParam
                Me.lParam = lParam
            End Sub
        End Class
        ''' <summary>
        ''' Raised for every callback message, except that control codes 4 to 7 are held back while
        ''' a HID command is waiting.
        ''' </summary>
        Public Event OnGHIDProc(ByVal Sender As Object, ByVal e As OnGHIDProcEventArgs)

        ''' <summary>
        ''' Payload of OnDevice. DeviceName is DevicePrefix followed by the one-based device number,
        ''' and Device is the string returned by GetParamString when the message arrived.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode(), ProgId("OnDeviceEventArgs_NET.OnDeviceEventArgs"), System.Diagnostics.DebuggerDisplay("DeviceName: {DeviceName}, Event: {[Event]}")> Public NotInheritable Class OnDeviceEventArgs : Inherits EventArgs
            Public ReadOnly [Event] As DeviceEventConstants
            Public ReadOnly DeviceName As String
            Public ReadOnly Device As String
            Public Sub New(ByVal iEvent As DeviceEventConstants, ByVal szDeviceName As String, ByVal szDevice As String)
                [Event] = iEvent
                DeviceName = szDeviceName
                Device = szDevice
            End Sub
        End Class
        Public Event OnDevice(ByVal Sender As Object, ByVal e As OnDeviceEventArgs)

        ''' <summary>
        ''' Serial-style notification raised with e set to Nothing. Handlers read CommEvent to learn
        ''' whether data arrived, the send side changed, a buffer overflowed or CTS changed.
        ''' </summary>
        Public Event OnComm(ByVal Sender As Object, ByVal e As System.EventArgs)

#End Region

#Region " DLL Handle "

        ''' <summary>
        ''' One entry of the shared module list: the native module handle, whether this code loaded
        ''' it with LoadLibrary (and so may free it), and how many GHIDIODLLHandle objects use it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> Private Class DLLHandle
            Public ReadOnly IsLoadHandle As Boolean
            Public ReadOnly Handle As IntPtr
            Public UseCount As Integer
            Public Sub New(ByVal hHandle As IntPtr, ByVal bIsLoadHandle As Boolean)
                IsLoadHandle = bIsLoadHandle
                Handle = hHandle
                UseCount = 1
            End Sub
        End Class

        ''' <summary>
        ''' Reference-counted list of module handles, so several GHIDIO instances share one loaded
        ''' library and only the last release frees it.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> Private Class DLLHandleList
            Private m_oDLLHandleList As Generic.List(Of DLLHandle)
            Public Sub New()
                m_oDLLHandleList = New Generic.List(Of DLLHandle)
            End Sub
            ''' <summary>
            ''' Linear search by handle value under the list lock. Returns Nothing when the handle
            ''' is absent, and also on any exception.
            ''' </summary>
            Public Function FindHandle(ByVal hHandle As IntPtr) As DLLHandle
                Dim oDLLHandle As DLLHandle = Nothing, iIndex As Integer
                Try
                    SyncLock m_oDLLHandleList
                        With m_oDLLHandleList
                            For iIndex = 0 To .Count - 1
                                If hHandle = .Item(iIndex).Handle Then
                                    oDLLHandle = .Item(iIndex)
                                    Exit For
                                End If
                            Next
                        End With
                    End SyncLock
                Catch ex As Exception
                    oDLLHandle = Nothing
                End Try
                Return oDLLHandle
            End Function
            ''' <summary>
            ''' A zero handle (lookup and load both failed) returns Nothing, which makes
            ''' GHIDIODLLHandle.IsHandleCreated False. A handle already listed gets its count raised
            ''' by one; a new handle is added with a count of 1.
            ''' </summary>
            Public Function AddUseHandle(ByVal hHandle As IntPtr, ByVal bIsLoadHandle As Boolean) As DLLHandle
                Dim oDLLHandle As DLLHandle = Nothing
                If Not (IntPtr.Zero = hHandle) Then
                    oDLLHandle = FindHandle(hHandle)
                    If Not (oDLLHandle Is Nothing) Then
                        SyncLock Me
                            oDLLHandle.UseCount += 1
                        End SyncLock
                    Else
                        oDLLHandle = New DLLHandle(hHandle, bIsLoadHandle)
                        SyncLock m_oDLLHandleList
                            m_oDLLHandleList.Add(oDLLHandle)
                        End SyncLock
                    End If
                End If
                Return oDLLHandle
            End Function
            ''' <summary>
            ''' Lowers the count. When it reaches zero, removes the entry and returns whether it
            ''' came from LoadLibrary; the caller frees the module only on True. A Nothing entry or
            ''' a count already at zero returns False. Example: two users of a loaded module; the
            ''' first release goes from 2 to 1 and returns False, the second goes from 1 to 0 and
            ''' returns True.
            ''' </summary>
            Public Function RemoveUseHandle(ByVal oHandle As DLLHandle) As Boolean
                Dim bIsLoadHandle As Boolean = False
                If oHandle IsNot Nothing Then
                    SyncLock m_oDLLHandleList
                        With oHandle
                            If (0 < .UseCount) Then
                                .UseCount -= 1
                                If (0 = .UseCount) Then
                                    bIsLoadHandle = oHandle.IsLoadHandle
                                    m_oDLLHandleList.Remove(oHandle)
                                End If
                            End If
                        End With
                    End SyncLock
                End If
                Return bIsLoadHandle
            End Function
            ''' <summary>
            ''' Same release keyed by handle value; an unknown handle finds Nothing and returns
            ''' False.
            ''' </summary>
            Public Function RemoveUseHandle(ByVal hHandle As IntPtr) As Boolean
                Return RemoveUseHandle(FindHandle(hHandle))
            End Function
        End Class

        ''' <summary>
        ''' Per-instance reference to the GHIDIO module that sits next to this assembly. The
        ''' constructor reuses a module already in the process (GetModuleHandle) or loads it, then
        ''' registers it in the shared m_oLoadHandleList; Close releases that registration.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()> Private Class GHIDIODLLHandle
            Private m_oDLLHandle As DLLHandle
            Public ReadOnly Handle As IntPtr
            ''' <summary>
            ''' Shared across all instances, so every GHIDIO object counts against the same module
            ''' entries.
            ''' </summary>
            Private Shared m_oLoadHandleList As New DLLHandleList
            Public Sub New()
                Dim szLibFileName As String, bIsLoadHandle As Boolean
                bIsLoadHandle = False
                m_oDLLHandle = Nothing
                szLibFileName = GetGHIDIODLLPath()
                Dim hLibHandle As IntPtr
                Try
                    ' A module found this way was not loaded here, so bIsLoadHandle stays False
                    ' and Close never frees it; only a LoadLibrary result is marked as freeable.
                    hLibHandle = GetModuleHandle(szLibFileName)
                    If (IntPtr.Zero = hLibHandle) Then
                        hLibHandle = LoadLibrary(szLibFileName)
                        If Not (IntPtr.Zero = hLibHandle) Then
                            bIsLoadHandle = True
                        End If
                    End If
                Catch ex As Exception
                    hLibHandle = IntPtr.Zero
                End Try
                Handle = hLibHandle
                ' With a zero handle this stores Nothing, so IsHandleCreated reports False and
                ' createGHIDIO skips the native Create call.
                m_oDLLHandle = m_oLoadHandleList.AddUseHandle(hLibHandle, bIsLoadHandle)
            End Sub
            Public ReadOnly Property IsHandleCreated() As Boolean
                Get
                    Dim bCreated As Boolean = False
                    If m_oDLLHandle IsNot Nothing Then
                        bCreated = True
                    End If
                    Return bCreated
                End Get
            End Property
            ''' <summary>
            ''' Frees the module only when this was the last user and the handle came from
            ''' LoadLibrary; in every other case m_oDLLHandle stays set.
            ''' </summary>
            Public Sub Close()
                SyncLock Me
                    If m_oDLLHandle IsNot Nothing Then
                        If m_oLoadHandleList.RemoveUseHandle(m_oDLLHandle) Then
                            FreeLibrary(m_oDLLHandle.Handle)
                            m_oDLLHandle = Nothing
                        End If
                    End If
                End SyncLock
            End Sub
            ''' <summary>
            ''' Looks up an export by name with GetProcAddress; returns False when no module handle
            ''' was obtained.
            ''' </summary>
            Public Function IsFunctionSupported(ByVal szFunctionName As String) As Boolean
                Dim bSetOK As Boolean = False
                If IsHandleCreated Then
                    If Not (IntPtr.Zero = GetProcAddress(Handle, szFunctionName)) Then
                        bSetOK = True
                    End If
                End If
                Return bSetOK
            End Function
        End Class

#End Region

#Region " Implement Functions / Subs "

        ''' <summary>
        ''' Length that treats Nothing as zero, so callers can size frames from optional parameter
        ''' arrays.
        ''' </summary>
        Private Function BytesSize(ByVal bBytes() As Byte) As Integer
            Dim iSize As Integer
            iSize = 0
            If Nothing IsNot bBytes Then
                iSize = bBytes.Length
            End If
            Return iSize
        End Function

        ''' <summary>
        ''' Byte count of szData under the system default ANSI code page, which can exceed Len for
        ''' double-byte characters. Any exception, including GetBytes rejecting a Nothing argument,
        ''' leaves the result at 0.
        ''' </summary>
        Private Function LenX(ByVal szData As String) As Integer
            Dim iLen As Integer
            Try
                iLen = Encoding.Default.GetBytes(szData).Length '//get byte length from unicode(pickup lo-byte of system default code page)
            Catch ex As Exception
                '// unknown code page
            End Try
            Return iLen
        End Function

        '複制int16();Byte();int32();值於Bytebuffer
        Private Function m_bVarToBytes(ByVal vData As Object) As Byte()
            ' Converts the value given to Output, DataOutput or ControlOutput into bytes. A Byte
            ' becomes one byte. Integer types and Char are laid out by BitConverter in the
            ' machine's byte order (Int32 258 gives 02 01 00 00 on x86/x64). Strings use the
            ' default ANSI code page, and a Byte() is used as is. Any other type, including
            ' Nothing, yields Nothing, which callers treat as nothing to send.
            Dim bData() As Byte = Nothing
            If TypeOf vData Is Byte Then
                ReDim bData(0 To 0)
                bData(0) = CByte(vData)
            Else
                If TypeOf vData Is Int16 Then
                    bData = BitConverter.GetBytes(CShort(vData))
                Else
                    If TypeOf vData Is UInt16 Then
                        bData = BitConverter.GetBytes(CUShort(vData))
                    Else
                        If TypeOf vData Is Int32 Then
                            bData = BitConverter.GetBytes(CInt(vData))
                        Else
                            If TypeOf vData Is UInt32 Then
                                bData = BitConverter.GetBytes(CUInt(vData))
                            Else
                                If TypeOf vData Is Int64 Then
                                    bData = BitConverter.GetBytes(CLng(vData))
                                Else
                                    If TypeOf vData Is UInt64 Then
                                        bData = BitConverter.GetBytes(CULng(vData))
                                    Else
                                        ' A Char becomes a two-byte UTF-16 code unit, not one ANSI
                                        ' byte; pass a String to get code-page bytes.
                                        If TypeOf vData Is Char Then
                                            bData = BitConverter.GetBytes(CChar(vData))
                                        Else
                                            If TypeOf vData Is String Then
                                                bData = Encoding.Default.GetBytes(CStr(vData))
                                            Else
                                                If TypeOf vData Is Byte() Then
                                                    bData = CType(vData, Byte())
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Return bData
        End Function

#End Region

#Region " GHidIO Class Function "

        ''' <summary>
        ''' Prepares the native side. It clears the capability flags, picks the binding for the
        ''' process bitness, loads the module and re-probes the optional exports. Only if m_hGHID is
        ''' still zero does it create the native object for m_iVendorID and m_iProductID and
        ''' register the callback. It runs from the constructor and again from NumberOfCommPorts,
        ''' EnumCommPort and PortOpen; later runs reuse the existing handle and binding.
        ''' </summary>
        Private Sub createGHIDIO()

            m_bIsCanAddNewUSBID = False
            m_bIsCanGetUSBInfo = False
            m_bIsHIDStandardIOSupported = False
            m_bIsCheckDevicesIsChangedSupported = False
            ' The binding is chosen once. Is64BitProcess must agree with the DLL that
            ' GHIDIODLLHandle loads, and both decide by IntPtr.Size.
            If m_hHIDIOLib Is Nothing Then
                If (Is64BitProcess) Then
                    m_hHIDIOLib = New GHIDIOLibx64
                Else
                    m_hHIDIOLib = New GHIDIOLib
                End If
            End If

            If m_hDLLHandle Is Nothing Then m_hDLLHandle = New GHIDIODLLHandle

            If m_hDLLHandle IsNot Nothing Then
                With m_hDLLHandle
                    If .IsHandleCreated Then
                        ' Each probe enables a group of wrappers. ghidAddNewUSBID gates
                        ' AddNewUSBID and DeviceIsUSBID, ghidGetDeviceUSBID gates the device-info
                        ' calls, ghidFlushQueue gates the report and feature calls, and
                        ' ghidCheckDevicesIsChanged gates CheckDevicesIsChanged and IsHIDIOReady.
                        m_bIsCanAddNewUSBID = .IsFunctionSupported("ghidAddNewUSBID")
                        m_bIsCanGetUSBInfo = .IsFunctionSupported("ghidGetDeviceUSBID")
                        m_bIsHIDStandardIOSupported = .IsFunctionSupported("ghidFlushQueue")
                        m_bIsCheckDevicesIsChangedSupported = .IsFunctionSupported("ghidCheckDevicesIsChanged")
                        If IntPtr.Zero = m_hGHID Then
                            Try
                                If Not m_hHIDIOLib Is Nothing Then
                                    m_hGHID = m_hHIDIOLib.Create( _
                                        m_iVendorID, _
                                        m_iProductID)
                                    If (IntPtr.Zero <> m_hGHID) Then
                                        ' Registered only for a non-zero handle, with the current
                                        ' managed thread id as the extra parameter. The PortOpen
                                        ' setter registers the same delegate again after each
                                        ' successful open.
                                        m_hHIDIOLib.SetCallBackProc( _
                                            m_hGHID, _
                                            m_oGHIDIOCallBackProc, _
                                            System.Threading.Thread.CurrentThread.ManagedThreadId)
                                    End If
                                End If
                                ' Reached even when Create returned zero. An exception from the
                                ' native call, such as the Declare binding failing to find its
                                ' DLL, lands in the Catch and clears the flag instead.
                                m_bIsLoadGHIDDLL = True

                            Catch ex As Exception
                                '// Unable to locate the GHIDIO.DLL dll
                                m_bIsLoadGHIDDLL = False
                            End Try
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' True for a 64-bit process, where pointers are 8 bytes.
        ''' </summary>
        Private Shared ReadOnly Property Is64BitProcess() As Boolean
            Get
                Dim bIsX64Process As Boolean = False
                'Win64 Check
                If 8 = IntPtr.Size Then bIsX64Process = True
                Return bIsX64Process
            End Get
        End Property

        ''' <summary>
        ''' Builds the full path of the native DLL from the folder of the executing assembly,
        ''' choosing GHIDIOx64.dll or GHIDIO.dll by bitness. InStrRev finds the last backslash and
        ''' Left keeps everything up to and including it.
        ''' </summary>
        Private Shared Function GetGHIDIODLLPath() As String
            Dim szDLLFile As String

            szDLLFile = Reflection.Assembly.GetExecutingAssembly().Location 'DLL 在執行程式的同資料夾
            Dim ipos As Integer
            ipos = InStrRev(szDLLFile, "\", -1)
            If ipos > 0 Then
                szDLLFile = Left(szDLLFile, ipos)
            End If
            If Is64BitProcess Then
                szDLLFile = szDLLFile + "\GHIDIOx64.dll"
            Else
                szDLLFile = szDLLFile + "\GHIDIO.dll"
            End If
            Return szDLLFile
        End Function

        ''' <summary>
        ''' Public probe for any native export. It creates the module reference on first use, so it
        ''' works before the port is opened.
        ''' </summary>
        Public Function IsFunctionSupported(ByVal szFunctionName As String) As Boolean
            If m_hDLLHandle Is Nothing Then m_hDLLHandle = New GHIDIODLLHandle
            Return m_hDLLHandle.IsFunctionSupported(szFunctionName)
        End Function

        ''' <summary>
        ''' The IDs are stored before createGHIDIO because the native Create call reads them. The
        ''' object starts closed, with binary input, 19200 baud recorded for the next USB300 open
        ''' and a receive threshold of 1; the timer stays off until RThreshold is set.
        ''' </summary>
        Public Sub New(ByVal iVendorID As Integer, ByVal iProductID As Integer)
            m_iVendorID = iVendorID
            m_iProductID = iProductID

            createGHIDIO()

            With m_oTimerReceive
                .Enabled = False
                .Interval = 50
            End With

            m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary
            m_iBaudrate = 19200
            m_iRThreshold = 1
        End Sub

        ''' <summary>
        ''' Uses GHID_DEFAULT_VID and GHID_DEFAULT_PID.
        ''' </summary>
        Public Sub New()
            Me.New(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
        End Sub

#End Region

#Region " GHidIO CallBack "
        ''' <summary>
        ''' Invoked by the native library for each message. It first forwards the raw message
        ''' through OnGHIDProc, unless a HID command is waiting and the code is a control one. It
        ''' then turns known codes into serial-style OnComm events or OnDevice plug events. No
        ''' return value is assigned, so it returns 0.
        ''' </summary>
        Private Function GHIDIOCallBackProc(ByVal hGHID As IntPtr, _
            ByVal uMsg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As Int32

            ' While a HID command runs, codes 4 to 7 belong to the command loop and are not
            ' forwarded.
            If m_bIsSendCMD Then
                Select Case wParam
                    Case 4 'GHIDIO_MSG_READ_CTRL
                        '// for master timeout
                    Case 5 'GHIDIO_MSG_READ_CTRL_OVER
                    Case 6 'GHIDIO_MSG_WRITE_CTRL
                    Case 7 'GHIDIO_MSG_WRITE_CTRL_OVER
                    Case Else
                        RaiseEvent OnGHIDProc(Me, New OnGHIDProcEventArgs(wParam, lParam))
                End Select
            Else
                RaiseEvent OnGHIDProc(Me, New OnGHIDProcEventArgs(wParam, lParam))
            End If

            Dim szDevice As String
            Select Case wParam
                Case 0 'GHIDIO_MSG_READ
                    ' A data arrival raises comEvReceive only when no GNet command owns the data
                    ' buffer, RThreshold is positive and InBufferCount has reached it; in control
                    ' mode InBufferCount counts the control buffer. Example: RThreshold 1 fires on
                    ' the first byte, while RThreshold 0 turns the notification off.
                    If Not m_bIsSendCMDToData Then
                        If m_iRThreshold > 0 Then
                            If InBufferCount >= m_iRThreshold Then 'comEvReceive
                                m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                                RaiseEvent OnComm(Me, Nothing)
                            End If
                        End If
                    End If
                Case 1 'GHIDIO_MSG_READ_OVER
                    m_iCommEvent = IMSComm.CommEventConstants.comEventRxOver
                    RaiseEvent OnComm(Me, Nothing)
                Case 2 'GHIDIO_MSG_WRITE
                    m_iCommEvent = IMSComm.CommEventConstants.comEvSend
                    RaiseEvent OnComm(Me, Nothing)
                Case 3 'GHIDIO_MSG_WRITE_OVER
                    m_iCommEvent = IMSComm.CommEventConstants.comEventTxFull
                    RaiseEvent OnComm(Me, Nothing)
                ' Control data arriving calls m_oTimeout.Reset, which is the same object the
                ' SendHIDCMD loop polls for IsTimeout.
                Case 4 'GHIDIO_MSG_READ_CTRL
                    m_oTimeout.Reset()
                Case 5 'GHIDIO_MSG_READ_CTRL_OVER
                Case 6 'GHIDIO_MSG_WRITE_CTRL
                Case 7 'GHIDIO_MSG_WRITE_CTRL_OVER
                Case 8 'GHIDIO_MSG_DEV_ERR_STOP
                    szDevice = m_hHIDIOLib.GetParamString(hGHID)
                    ' The device name is DevicePrefix plus lParam + 1, so the native zero-based
                    ' index becomes a one-based number: with a prefix of "HID", lParam 0 gives
                    ' "HID1". The parameter string is fetched from the native side at the time of
                    ' the message.
                    RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemoveClosed, DevicePrefix + CStr(lParam.ToInt32 + 1), szDevice))
                Case 16 'GHIDIO_MSG_DEV_INSERT
                    szDevice = m_hHIDIOLib.GetParamString(hGHID)
                    RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DevicePlugin, DevicePrefix + CStr(lParam.ToInt32 + 1), szDevice))
                Case 17 'GHIDIO_MSG_DEV_REMOVE
                    szDevice = m_hHIDIOLib.GetParamString(hGHID)
                    RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemove, DevicePrefix + CStr(lParam.ToInt32 + 1), szDevice))
                ' Error stop (8), remove-stop (9) and close-remove (18) all report
                ' DeviceRemoveClosed, while plain removal (17) reports DeviceRemove.
                Case 9, 18 'GHIDIO_MSG_DEV_REMOVE_STOP, GHIDIO_MSG_DEV_CLOSE_REMOVE
                    szDevice = m_hHIDIOLib.GetParamString(hGHID)
                    RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemoveClosed, DevicePrefix + CStr(lParam.ToInt32 + 1), szDevice))
                Case 35  'GHIDIO_MSG_DEV_CTS_CHANGE
                    m_iCommEvent = IMSComm.CommEventConstants.comEvCTS
                    RaiseEvent OnComm(Me, Nothing)
                ' Codes 5 to 7 and 10 to 15 are accepted without action, and unlisted codes fall
                ' through without effect.
                Case 10
                Case 11
                Case 12
                Case 13
                Case 14
                Case 15
            End Select

        End Function

#End Region

#Region " Implement HIDIO Property "

        ''' <summary>
        ''' ScanTiming, Break, CTSHolding, DevicePrefix and AsyncIO forward straight to the native
        ''' object and need only a created handle, not an open port. Without a handle the getters
        ''' return default values and the setters do nothing.
        ''' </summary>
        Public Property [ScanTiming]() As Integer
            Get
                If Nothing <> m_hGHID Then
                    Return m_hHIDIOLib.GetScanTiming( _
                        m_hGHID)
                End If
            End Get
            Set(ByVal Value As Integer)
                If Nothing <> m_hGHID Then
                    m_hHIDIOLib.SetScanTiming( _
                        m_hGHID, _
                        Value)
                End If
            End Set
        End Property

        Public Property [Break]() As Boolean
            Get
                If Nothing <> m_hGHID Then
                    Return m_hHIDIOLib.GetBreak( _
                        m_hGHID)
                End If
            End Get
            Set(ByVal Value As Boolean)
                If Nothing <> m_hGHID Then
                    m_hHIDIOLib.SetBreak( _
                        m_hGHID, _
                        Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' No native call backs this property; it returns False in every case, and DSRHolding does
        ''' the same.
        ''' </summary>
        Public ReadOnly Property [CDHolding]() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Exposes the native handle itself, which is IntPtr.Zero when creation failed.
        ''' </summary>
        Public ReadOnly Property [CommID]() As IntPtr
            Get
                Return m_hGHID
            End Get
        End Property

        ''' <summary>
        ''' Device string passed to the native Open, normally a name from EnumCommPort. It changes
        ''' only while the port is closed, so a value assigned while the port is open is ignored.
        ''' </summary>
        Public Property [CommPort]() As String
            Get
                Return m_szPortName
            End Get
            Set(ByVal Value As String)
                If Not PortOpen Then PortOpen = False
                If Not PortOpen Then
                    m_szPortName = Value
                End If
            End Set
        End Property

        Public ReadOnly Property [CTSHolding]() As Boolean
            Get
                If Nothing <> m_hGHID Then
                    Return m_hHIDIOLib.GetCTSHolding( _
                        m_hGHID)
                End If
            End Get
        End Property

        Public ReadOnly Property [DSRHolding]() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property [DTREnable]() As Boolean
            Get
                Return m_bIsDTREnable
            End Get
            Set(ByVal Value As Boolean)
                m_bIsDTREnable = Value
            End Set
        End Property

        Public Property [EOFEnable]() As Boolean
            Get
                Return m_bIsEOFEnable
            End Get
            Set(ByVal Value As Boolean)
                m_bIsEOFEnable = Value
            End Set
        End Property

        Public Property [HandShaking]() As IMSComm.HandshakeConstants
            Get
                Return m_iHandShaking
            End Get
            Set(ByVal Value As IMSComm.HandshakeConstants)
                m_iHandShaking = Value
            End Set
        End Property

        ''' <summary>
        ''' Reports the control buffer count when control mode is on and no HID command runs;
        ''' otherwise the data buffer count, unless a GNet command owns it. A closed port, or a
        ''' command in the way, reports 0.
        ''' </summary>
        Public Property [InBufferCount]() As Integer
            Get
                Dim iInBufferCount As Integer = Nothing
                If PortOpen Then
                    If m_bIsHIDControlMode And Not m_bIsSendCMD Then
                        '// read control msg always
                        iInBufferCount = m_hHIDIOLib.BytesToReadCtrl( _
                            m_hGHID)
                    ElseIf Not m_bIsSendCMDToData Then
                        iInBufferCount = m_hHIDIOLib.BytesToRead( _
                        m_hGHID)
                    End If

                End If
                Return iInBufferCount
            End Get
            Set(ByVal Value As Integer)
                ' Only the value 0 has an effect: it discards the buffer chosen by the same rules
                ' as the getter. Any other value is ignored.
                If 0 = Value Then
                    If PortOpen Then
                        If m_bIsHIDControlMode And Not m_bIsSendCMD Then
                            m_hHIDIOLib.DiscardReadCtrlBuffer( _
                                m_hGHID)
                        ElseIf Not m_bIsSendCMDToData Then
                            m_hHIDIOLib.DiscardReadBuffer( _
                                m_hGHID)
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' The getter reads the live native size only while the port is open and returns 0
        ''' otherwise. The setter raises values below 4096 to 4096, remembers the result for the
        ''' next open and applies it at once if the port is open. Example: 1000 becomes 4096.
        ''' </summary>
        Public Property [InBufferSize]() As Integer
            Get
                Dim iInBufferSize As Integer = Nothing
                If PortOpen Then
                    iInBufferSize = m_hHIDIOLib.GetReadBufferSize( _
                        m_hGHID)
                End If
                Return iInBufferSize
            End Get
            Set(ByVal Value As Integer)
                If Value < 4096 Then
                    Value = 4096
                End If
                m_iInBufferSize = Value
                If PortOpen Then
                    m_hHIDIOLib.SetReadBufferSize( _
                        m_hGHID, _
                        Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads up to iLength bytes into bBuffer at iOffset through a temporary array, from the
        ''' control or data channel according to IsHIDControlMode, and returns the number copied.
        ''' </summary>
        Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Dim bBuff() As Byte
            Dim iReadLen As Integer
            iReadLen = 0
            If Nothing Is bBuffer Then Return iReadLen
            ' The length is clipped to the space after iOffset. Example: a 10-byte buffer with
            ' offset 4 and length 8 reads at most 6. An offset at or past the end leaves a length
            ' of zero or less, which returns 0.
            If (iLength + iOffset) > bBuffer.Length Then iLength = bBuffer.Length - iOffset
            If 0 >= iLength Then Return iReadLen
            ReDim bBuff(0 To iLength - 1)

            If m_bIsHIDControlMode Then
                iReadLen = m_hHIDIOLib.ReadCtrl( _
                                m_hGHID, _
                                bBuff, _
                                0, _
                                bBuff.Length)
            Else
                iReadLen = m_hHIDIOLib.Read( _
                    m_hGHID, _
                    bBuff, _
                    0, _
                    bBuff.Length)
            End If
            ' Only the byte count the native read reports is copied, so the rest of bBuffer is
            ' left untouched.
            If 0 < iReadLen Then
                Array.Copy(bBuff, 0, bBuffer, iOffset, iReadLen)

            End If
            Return iReadLen
        End Function

        ''' <summary>
        ''' Same as Read, but always uses the control channel, whatever IsHIDControlMode says and
        ''' whether or not a command is running.
        ''' </summary>
        Public Function ReadCtrl(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Dim bBuff() As Byte
            Dim iReadLen As Integer
            iReadLen = 0
            If Nothing Is bBuffer Then Return iReadLen
            If (iLength + iOffset) > bBuffer.Length Then iLength = bBuffer.Length - iOffset
            If 0 >= iLength Then Return iReadLen
            ReDim bBuff(0 To iLength - 1)
            iReadLen = m_hHIDIOLib.ReadCtrl( _
                m_hGHID, _
                bBuff, _
                0, _
                bBuff.Length)
            If 0 < iReadLen Then
                Array.Copy(bBuff, 0, bBuffer, iOffset, iReadLen)
            End If
            Return iReadLen
        End Function

        ''' <summary>
        ''' Takes what is buffered on the current channel (control when IsHIDControlMode is on, data
        ''' otherwise), capped by InputLen when that is non-zero. Returns a Byte() in binary mode,
        ''' or otherwise a string decoded with the default ANSI code page. Unlike InBufferCount, it
        ''' does not consult m_bIsSendCMD or m_bIsSendCMDToData.
        ''' </summary>
        Public ReadOnly Property [Input]() As Object
            Get
                Dim iInBufferCount As Integer, iReadLen As Integer
                Dim bData() As Byte = Nothing
                Dim vData As Object = Nothing
                iReadLen = 0
                If PortOpen Then
                    Dim bReadCtrl As Boolean = False
                    If m_bIsHIDControlMode Then
                        bReadCtrl = True
                    End If
                    If bReadCtrl Then
                        '// read control msg always
                        iInBufferCount = m_hHIDIOLib.BytesToReadCtrl( _
                            m_hGHID)
                    Else

                        iInBufferCount = m_hHIDIOLib.BytesToRead( _
                            m_hGHID)
                    End If
                    ' InputLen caps the read: with 10 bytes buffered and InputLen 4, this takes 4
                    ' and leaves 6 for the next read.
                    If (0 <> m_iInputLen) Then
                        If (iInBufferCount > m_iInputLen) Then
                            iInBufferCount = m_iInputLen
                        End If
                    End If
                    If (0 < iInBufferCount) Then
                        ReDim bData(0 To iInBufferCount - 1)
                        If bReadCtrl Then
                            '// read control msg always
                            iReadLen = m_hHIDIOLib.ReadCtrl( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length)
                        Else

                            iReadLen = m_hHIDIOLib.Read( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length)
                        End If
                        ' A read that returns fewer bytes than counted shrinks the array to fit,
                        ' and a read of 0 yields Nothing. Text mode then returns Nothing rather
                        ' than an empty string when nothing was read.
                        If 0 = iReadLen Then
                            bData = Nothing
                        Else
                            If iReadLen <> iInBufferCount Then
                                ReDim Preserve bData(0 To iReadLen - 1)
                            End If
                        End If
                    End If
                End If

                If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                    vData = bData
                Else
                    If (0 < iReadLen) Then
                        vData = Encoding.Default.GetString(bData)
                    End If
                End If
                Return vData
            End Get
        End Property

        ''' <summary>
        ''' 0 means no limit.
        ''' </summary>
        Public Property [InputLen]() As Integer
            Get
                Return m_iInputLen
            End Get
            Set(ByVal Value As Integer)
                m_iInputLen = Value
            End Set
        End Property

        Public Property [InputMode]() As IMSComm.InputModeConstants
            Get
                Return m_iInputMode
            End Get
            Set(ByVal Value As IMSComm.InputModeConstants)
                m_iInputMode = Value
            End Set
        End Property

        Public Property NullDiscard() As Boolean
            Get
                Return m_bIsNullDiscard
            End Get
            Set(ByVal Value As Boolean)
                m_bIsNullDiscard = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the pending write count only while the port is open. Setting 0
        ''' discards pending write data; any other value is ignored.
        ''' </summary>
        Public Property [OutBufferCount]() As Integer
            Get
                Dim iOutBufferCount As Integer = Nothing
                If PortOpen Then
                    iOutBufferCount = m_hHIDIOLib.BytesToWrite( _
                        m_hGHID)
                End If
                Return iOutBufferCount
            End Get
            Set(ByVal Value As Integer)
                If 0 = Value Then
                    If PortOpen Then
                        m_hHIDIOLib.DiscardWriteBuffer( _
                            m_hGHID)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mirrors InBufferSize for the write side: values below 4096 become 4096, and the result
        ''' is remembered and applied if the port is open.
        ''' </summary>
        Public Property [OutBufferSize]() As Integer
            Get
                Dim iOutBufferSize As Integer = Nothing
                If PortOpen Then
                    iOutBufferSize = m_hHIDIOLib.GetWriteBufferSize( _
                        m_hGHID)
                End If
                Return iOutBufferSize
            End Get
            Set(ByVal Value As Integer)
                If Value < 4096 Then
                    Value = 4096
                End If
                m_iOutBufferSize = Value
                If PortOpen Then
                    m_hHIDIOLib.SetWriteBufferSize( _
                        m_hGHID, _
                        Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Writes iLength bytes from iOffset on the channel chosen by IsHIDControlMode, clipped as
        ''' in Read. The native call reports only success, so the result is either the full clipped
        ''' length or 0.
        ''' </summary>
        Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Dim bWriteOK As Boolean
            Dim iWriteLen As Integer
            iWriteLen = 0
            If Nothing Is bBuffer Then Return iWriteLen
            If (iLength + iOffset) > bBuffer.Length Then iLength = bBuffer.Length - iOffset
            If 0 >= iLength Then Return iWriteLen

            If m_bIsHIDControlMode Then
                bWriteOK = m_hHIDIOLib.WriteCtrl( _
                    m_hGHID, _
                    bBuffer, _
                    iOffset, _
                    iLength)
            Else
                bWriteOK = m_hHIDIOLib.Write( _
                    m_hGHID, _
                    bBuffer, _
                    iOffset, _
                    iLength)
            End If

            If bWriteOK Then
                iWriteLen = iLength
            End If
            Return iWriteLen
        End Function

        ''' <summary>
        ''' Control-channel write whatever the mode, with the same clipping and the same
        ''' all-or-nothing result as Write.
        ''' </summary>
        Public Function WriteCtrl(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Dim bWriteOK As Boolean
            Dim iWriteLen As Integer
            iWriteLen = 0
            If Nothing Is bBuffer Then Return iWriteLen
            If (iLength + iOffset) > bBuffer.Length Then iLength = bBuffer.Length - iOffset
            If 0 >= iLength Then Return iWriteLen

            bWriteOK = m_hHIDIOLib.WriteCtrl( _
                    m_hGHID, _
                    bBuffer, _
                    iOffset, _
                    iLength)

            If bWriteOK Then
                iWriteLen = iLength
            End If
            Return iWriteLen
        End Function

        ''' <summary>
        ''' Serial-style output: converts the value with m_bVarToBytes and writes it on the current
        ''' channel. Unsupported types, empty data or a closed port send nothing, and the native
        ''' result is not reported back.
        ''' </summary>
        Public WriteOnly Property [Output]() As Object
            Set(ByVal Value As Object)
                Dim iOutBufferCount As Integer
                Dim bData() As Byte
                bData = m_bVarToBytes(Value)
                iOutBufferCount = BytesSize(bData)
                If iOutBufferCount > 0 Then
                    If PortOpen Then
                        If m_bIsHIDControlMode Then
                            m_hHIDIOLib.WriteCtrl( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length)
                        Else
                            m_hHIDIOLib.Write( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length)
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Kept for the serial-style interface: reads give Nothing and writes are ignored.
        ''' </summary>
        Public Property [ParityReplace]() As String
            Get
                'GHIDIO 是直接把CMD 傳往HIDIO
                Return Nothing
            End Get
            Set(ByVal Value As String)

            End Set
        End Property

        ''' <summary>
        ''' The getter asks the native object whether it is open; with no handle or no binding it
        ''' returns False.
        ''' </summary>
        Public Property [PortOpen]() As Boolean
            Get
                Dim bPortOpen As Boolean = False
                If Nothing <> m_hGHID Then
                    If Not m_hHIDIOLib Is Nothing Then
                        bPortOpen = m_hHIDIOLib.IsOpen(m_hGHID)
                    End If
                End If
                Return bPortOpen
            End Get
            Set(ByVal Value As Boolean)
                ' The setter works in order. It rebuilds the native object if it was never
                ' created, closes any open device (first restoring the USB300 I/O direction), and
                ' then, when opening, opens CommPort and configures it. Setting True on an open
                ' port therefore closes it and reopens it.
                If Nothing = m_hGHID Then
                    If Value Then
                        'preload GHID.dll
                        If m_bIsLoadGHIDDLL Then createGHIDIO()
                    End If
                Else
                    ' Before closing, a USB300 device gets back the direction stored in m_bSerial,
                    ' m_bPS2 and m_bHIDEx. A failed attempt is retried once after a 50 ms pause
                    ' and a discard command, and another 50 ms pause follows Close before any
                    ' reopen.
                    If m_hHIDIOLib.IsOpen(m_hGHID) Then
                        If m_bIsUSB300CmdSetEnabled Then
                            If Not SetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx) Then
                                System.Threading.Thread.Sleep(50)
                                USB300DiscardBuffer()
                                SetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                            End If
                        End If

                        m_hHIDIOLib.Close( _
                            m_hGHID)

                        System.Threading.Thread.Sleep(50)
                    End If
                End If

                If Nothing <> m_hGHID Then
                    If Value Then
                        ' The payload limit goes back to 12 before each open; the final
                        ' USB300DiscardBuffer below replaces it with the device's value.
                        m_iMaxCommandDataSize = DEFAULT_MAX_CMD_DATA_SIZE
                        If Me.m_hHIDIOLib.Open( _
                            m_hGHID, _
                            m_szPortName) Then
                            InBufferSize = m_iInBufferSize
                            OutBufferSize = m_iOutBufferSize
                            m_bIsUSB300CmdSetEnabled = False
                            Dim bOK As Boolean
                            ' The USB300 command set is turned on for the ISP product ID, or for a
                            ' product string containing "USB300" in any letter case. Both queries
                            ' give False or Nothing when their export is missing, which leaves the
                            ' command set off.
                            If DeviceIsUSBID(m_szPortName, GHID_DEFAULT_VID, GHID_ISP_PID) Then
                                m_bIsUSB300CmdSetEnabled = True
                            Else
                                Dim szProduct As String = ""
                                szProduct = GetDeviceProduct(m_szPortName)
                                If InStr(szProduct, "USB300", CompareMethod.Text) > 0 Then
                                    m_bIsUSB300CmdSetEnabled = True
                                End If
                            End If
                            ' The callback is registered again after every successful open.
                            m_hHIDIOLib.SetCallBackProc( _
                                m_hGHID, _
                                m_oGHIDIOCallBackProc, _
                                System.Threading.Thread.CurrentThread.ManagedThreadId)
                            ' For USB300 devices the recorded baud is sent to the device and the
                            ' current direction is read, with one retry after a discard. A final
                            ' discard then loads the device's command payload size into
                            ' m_iMaxCommandDataSize.
                            If m_bIsUSB300CmdSetEnabled Then
                                SetHIDBaudrate(m_iBaudrate)
                                bOK = GetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                                If Not bOK Then
                                    System.Threading.Thread.Sleep(50)
                                    USB300DiscardBuffer()
                                    bOK = GetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                                End If
                                If bOK Then
                                    m_bSerial = USB300SerialDirectConstants.USB300_SERIALTO_KEYBD
                                    m_bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                                    m_bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                                End If
                                USB300DiscardBuffer()
                            End If
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' These expose the direction fields that PortOpen restores on close.
        ''' </summary>
        Public ReadOnly Property USB300DefaultSerialTo() As USB300SerialDirectConstants
            Get
                Return m_bSerial
            End Get
        End Property

        Public ReadOnly Property USB300DefaultPS2To() As USB300PS2DirectConstants
            Get
                Return m_bPS2
            End Get
        End Property

        Public ReadOnly Property USB300DefaultHIDExTo() As USB300HIDDirectConstants
            Get
                Return m_bHIDEx
            End Get
        End Property

        ''' <summary>
        ''' Any positive value starts the one-shot timer, so a receive check runs after its 50 ms
        ''' interval even without a new read message. A value of 0 or less only stores the value,
        ''' which turns receive notifications off.
        ''' </summary>
        Public Property [RThreshold]() As Integer
            Get
                Return m_iRThreshold
            End Get
            Set(ByVal Value As Integer)
                m_iRThreshold = Value
                If m_iRThreshold > 0 Then
                    m_oTimerReceive.Enabled = True
                End If
            End Set
        End Property

        Public Property [RTSEnable]() As Boolean
            Get
                Return m_bIsRTSEnable
            End Get
            Set(ByVal Value As Boolean)
                m_bIsRTSEnable = Value
            End Set
        End Property

        ''' <summary>
        ''' Only the baud part is kept; the getter always reports no parity, 8 data bits and 1 stop
        ''' bit after the baud.
        ''' </summary>
        Public Property [Settings]() As String
            Get
                Return CStr(m_iBaudrate) + ",N,8,1"
            End Get
            Set(ByVal Value As String)
                Dim aszValues() As String, szValue As String
                Dim dVal As Double
                Dim iValue As Integer
                aszValues = Split(Value, ",")
                For Each szValue In aszValues
                    If IsNumeric(szValue) Then
                        dVal = Val(szValue)
                        ' The numbers 1, 1.5 and 2, and 4 to 8, are taken as the stop-bit and
                        ' data-bit fields and ignored; any other number becomes the baud. Example:
                        ' "9600,N,8,1" leaves iValue at 9600. A string with no other number leaves
                        ' iValue at 0.
                        Select Case dVal
                            Case 1, 1.5, 2
                            Case 4 To 8 '4 To 8 Case 結果是引用 Times To Times，非一般迴圈，只能一次執行
                            Case Else
                                iValue = CInt(dVal)
                        End Select
                    Else
                        Select Case UCase(Left(szValue, 1))
                            Case "E"
                            Case "M"
                            Case "N"
                            Case "O"
                            Case "S"
                        End Select
                    End If
                Next
                ' With an open USB300 device the baud is sent up to three times, 50 ms apart, and
                ' stored only on success (SetHIDBaudrate also stores it). Otherwise it is stored
                ' for the next open.
                If PortOpen AndAlso m_bIsUSB300CmdSetEnabled Then
                    For iIndex As Integer = 1 To 3
                        If SetHIDBaudrate(iValue) Then
                            m_iBaudrate = iValue
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(50)
                    Next
                Else
                    m_iBaudrate = iValue
                End If
            End Set
        End Property

        Public Property [SThreshold]() As Integer
            Get
                Return m_iSThreshold
            End Get
            Set(ByVal Value As Integer)
                m_iSThreshold = Value
            End Set
        End Property

#Region " HIDIO CommEvent "

        Public ReadOnly Property [CommEvent]() As IMSComm.CommEventConstants
            Get
                Return m_iCommEvent
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Prefix the native library uses for device names. It is the base of OnDevice names and of
        ''' the short name form that IsMyCommPort accepts; Nothing without a handle.
        ''' </summary>
        Public Property [DevicePrefix]() As String
            Get
                Dim szPrefix As String
                szPrefix = Nothing
                If Nothing <> m_hGHID Then
                    szPrefix = m_hHIDIOLib.GetDevicePrefix( _
                        m_hGHID)
                End If
                Return szPrefix
            End Get
            Set(ByVal Value As String)
                If Nothing <> m_hGHID Then
                    m_hHIDIOLib.SetDevicePrefix( _
                        m_hGHID, _
                        Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Native asynchronous-I/O switch; like the other native-backed properties, it needs only a
        ''' created handle.
        ''' </summary>
        Public Property [AsyncIO]() As Boolean
            Get
                Dim bIsAsyncIO As Boolean
                If Nothing <> m_hGHID Then
                    bIsAsyncIO = m_hHIDIOLib.GetAsyncIO( _
                        m_hGHID)
                End If
                Return bIsAsyncIO
            End Get
            Set(ByVal Value As Boolean)
                If Nothing <> m_hGHID Then
                    m_hHIDIOLib.SetAsyncIO( _
                        m_hGHID, _
                        Value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' One-shot: the timer is disabled first, then the same threshold test as the read callback
        ''' raises comEvReceive if enough data is buffered.
        ''' </summary>
        Private Sub m_oTimerReceive_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles m_oTimerReceive.Tick
            m_oTimerReceive.Enabled = False
            If 0 < m_iRThreshold Then
                If InBufferCount >= m_iRThreshold Then 'comEvReceive
                    m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                    RaiseEvent OnComm(Me, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Accepts two name forms. The first is DevicePrefix at the start of the name (any case)
        ''' followed by a number from 1 to 256. The second is a device path containing, in order,
        ''' "\hid", "vid", this instance's vendor ID as four hex digits, "pid", and the product ID
        ''' as four hex digits.
        ''' </summary>
        Public Function IsMyCommPort(ByVal szPortName As String) As Boolean
            Dim bIsPort As Boolean
            Dim szPort As String
            Dim szPortPrefix As String
            Dim iPort As Integer
            Dim iPos As Integer

            szPortPrefix = DevicePrefix
            If (1 = InStr(szPortName, szPortPrefix, CompareMethod.Text)) Then
                szPort = Mid(szPortName, Len(szPortPrefix) + 1)
                If (IsNumeric(szPort)) Then
                    iPort = CInt(szPort)
                    If ((1 <= iPort) And (iPort <= 256)) Then Return True
                End If
            Else
                '//dev/hid_vid_040Fpid_0145
                iPos = InStr(1, szPortName, "\hid", CompareMethod.Text)
                If 0 < iPos Then
                    iPos = InStr(iPos + 1, szPortName, "vid", CompareMethod.Text)
                End If
                If 0 < iPos Then
                    ' Adding 65536 forces at least five hex digits, so Right(..., 4) keeps a
                    ' zero-padded four-digit ID. Example: product ID 5 gives Hex(65541) = "10005",
                    ' which becomes "0005".
                    iPos = InStr(iPos + 1, szPortName, Right(Hex(65536 + m_iVendorID), 4), CompareMethod.Text)
                End If
                If 0 < iPos Then
                    iPos = InStr(iPos + 1, szPortName, "pid", CompareMethod.Text)
                End If
                If 0 < iPos Then
                    iPos = InStr(iPos + 1, szPortName, Right(Hex(65536 + m_iProductID), 4), CompareMethod.Text)
                End If
                If 0 < iPos Then
                    Return True
                End If
            End If
            Return bIsPort
        End Function

        ''' <summary>
        ''' Calls createGHIDIO first so the count works before any open, then asks the native side;
        ''' returns 0 without a handle.
        ''' </summary>
        Public Function NumberOfCommPorts() As Integer
            createGHIDIO()
            Dim iNumberOfDevice As Integer = 0
            If Nothing <> m_hGHID Then
                iNumberOfDevice = m_hHIDIOLib.NumberOfDevice(m_hGHID)
            End If
            Return iNumberOfDevice
        End Function

        ''' <summary>
        ''' The index goes to the native side unchanged, and the result is the name to assign to
        ''' CommPort.
        ''' </summary>
        Public Function EnumCommPort(ByVal Index As Integer) As String
            Dim szCommPort As String = Nothing
            createGHIDIO()
            If Nothing <> m_hGHID Then
                szCommPort = m_hHIDIOLib.EnumDeviceName(m_hGHID, Index)
            End If
            Return szCommPort
        End Function

        ''' <summary>
        ''' Both overloads return the fixed GHIDIO_NAME, whatever the index.
        ''' </summary>
        Public Function EnumCommPortEx(ByVal Index As Integer) As String
            Return GHIDIO_NAME
        End Function

        Public Function EnumCommPortEx(ByVal Index As String) As String
            Return GHIDIO_NAME
        End Function

#End Region

#Region " Implement HIDIO Method "

        ''' <summary>
        ''' Public direction values. SetUSB300IODirect packs them into one byte and
        ''' GetUSB300IODirect decodes them.
        ''' </summary>
        Public Enum USB300HIDDirectConstants As Integer
            USB300_HIDEXTO_SERIAL = &H1
            USB300_HIDEXTO_PS2 = 0
        End Enum

        Public Enum USB300PS2DirectConstants As Integer
            USB300_PS2TO_KEYBD = &H1
            USB300_PS2TO_HIDEX = 0
        End Enum

        Public Enum USB300SerialDirectConstants As Integer
            USB300_SERIALTO_HIDEX = &H1
            USB300_SERIALTO_KEYBD = 0
        End Enum

        ''' <summary>
        ''' Convenience overloads for commands without parameters or without reply data; the reply
        ''' array is dropped.
        ''' </summary>
        Public Function SendHIDCMD(ByVal bCmd As Byte) As Boolean
            Dim bOK As Boolean
            Dim bResults() As Byte
            Dim bData() As Byte = Nothing
            bResults = Nothing
            bOK = SendHIDCMD(bCmd, bData, bResults)
            bResults = Nothing
            Return bOK
        End Function

        Public Function SendHIDCMD(ByVal bCmd As Byte, ByVal bParams() As Byte) As Boolean
            Dim bOK As Boolean
            Dim bResults() As Byte = Nothing
            bOK = SendHIDCMD(bCmd, bParams, bResults)
            bResults = Nothing
            Return bOK
        End Function

        ''' <summary>
        ''' Sends one USB300 command on the control channel and waits for the reply. The request is
        ''' cmd, data length, data. The reply is read as two header bytes (reply code and data
        ''' length), then that many data bytes into bResults, and code 6 counts as acknowledged.
        ''' Needs an open port with the USB300 command set enabled and no other command running;
        ''' otherwise it returns False at once.
        ''' </summary>
        Public Function SendHIDCMD(ByVal bCmd As Byte, ByVal bParams() As Byte, ByRef bResults() As Byte) As Boolean
            '// support reentrant for IsBusy
            m_iBusy += 1
            Dim bOK As Boolean

            If (Not m_bIsSendCMD) Then
                If m_bIsUSB300CmdSetEnabled Then
                    m_bIsSendCMD = True
                    Try
                        If PortOpen Then
                            bResults = Nothing
                            Dim iReadLen As Integer
                            Dim bReadCmd As Boolean
                            Dim iDataLen As Integer, bData() As Byte
                            Dim bCmdByte(1) As Byte

                            '              cmd     len     data
                            iDataLen = BytesSize(bParams)
                            ' Example: cmd 1 with four parameter bytes gives the six-byte frame 01
                            ' 04 p0 p1 p2 p3. A parameter array longer than 255 bytes makes CByte
                            ' throw, and the Catch turns that into False.
                            ReDim bData(0 To iDataLen + 1)
                            bData(0) = bCmd
                            bData(1) = CByte(iDataLen)
                            If (0 < iDataLen) Then
                                Array.Copy(bParams, 0, bData, 2, iDataLen)
                            End If

                            ' Stale control data is discarded first, so the first two bytes read
                            ' afterwards are this command's header.
                            m_hHIDIOLib.DiscardReadCtrlBuffer( _
                                m_hGHID)
                            If m_hHIDIOLib.WriteCtrl( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length) Then

                                bOK = False
                                m_oTimeout.i = m_iTimeout
                                m_oTimeout.Reset()

                                bReadCmd = False
                                m_bIsCancel = False
                                While (Not m_bIsCancel) AndAlso Not m_oTimeout.IsTimeout
                                    '//讀回時間timeout要再重新設計，因為USB300 設定非同步時，在設定後開啟允許接收會造成忙線無法回應(改設同步就OK)
                                    '例 cmd set baud timeout 100毫秒時間內一定要回應，設定發使收允許通常120ms時間才會回應會造成timeout；
                                    '所以同步(擱置)時間要夠長。1秒可以測試成功，但一設定非同步時便會馬上失敗。
                                    '而發送指令時，要分2 cmd，一是set baudrate cmd 成功，二是set baudrate cmd執行完成，後者可重設timeout時間。

                                    iDataLen = m_hHIDIOLib.BytesToReadCtrl( _
                                        m_hGHID)
                                    ' The header is read only once two bytes are waiting. A zero
                                    ' data length ends the wait right away with no reply data.
                                    ' Otherwise later passes wait until the full length is
                                    ' buffered and then read it in one go.
                                    If 0 < iDataLen Then
                                        If Not bReadCmd Then
                                            If 1 < iDataLen Then
                                                '發送後是先讀到 2bytes cmd(1)+len(1)!
                                                iReadLen = m_hHIDIOLib.ReadCtrl( _
                                                    m_hGHID, _
                                                    bCmdByte, _
                                                    0, _
                                                    bCmdByte.Length)
                                                ' bOK depends only on the reply code. A zero-length
                                                ' reply with any other code ends with False, and an
                                                ' acknowledged reply whose data does not arrive
                                                ' before the timeout still returns True.
                                                bReadCmd = (2 = iReadLen) 'cmd + len = 2 bytes
                                                If (6 = bCmdByte(0)) Then
                                                    bOK = True 'cmd ack
                                                End If
                                                If (0 = bCmdByte(1)) Then
                                                    Exit While 'without response data
                                                End If
                                            End If
                                        Else
                                            ' bResults is sized exactly to the length from the
                                            ' header and is read only after that many bytes are
                                            ' waiting.
                                            If iDataLen >= bCmdByte(1) Then
                                                ReDim bResults(0 To bCmdByte(1) - 1)
                                                iReadLen = m_hHIDIOLib.ReadCtrl( _
                                                    m_hGHID, _
                                                    bResults, _
                                                    0, _
                                                    bResults.Length)
                                                If iReadLen >= bCmdByte(1) Then
                                                    Exit While 'with response data
                                                End If
                                            End If

                                        End If
                                    End If

                                    ' The 1 ms sleep and DoEvents keep the UI thread pumping while
                                    ' the loop polls. Handlers that run here can call
                                    ' CancelHIDCommand, and any command they try to send is
                                    ' refused by m_bIsSendCMD.
                                    System.Threading.Thread.Sleep(1)
                                    Try
                                        System.Windows.Forms.Application.DoEvents()
                                    Catch ex As Exception
#If DEBUG Then
                                        System.Diagnostics.Debug.Print("SendHIDCmd - " & ex.ToString)
#End If
                                    End Try
                                End While
                            End If
                        End If
                    Catch ex As Exception
#If DEBUG Then
                        System.Diagnostics.Debug.Print("SendHIDCmd - " & ex.ToString)
#End If
                    End Try
                    ' Cleared after the Try, so an exception does not leave the class stuck in
                    ' command mode.
                    m_bIsSendCMD = False
                End If
            End If

            m_iBusy -= 1
            Return bOK
        End Function

        ''' <summary>
        ''' Only sets the flag; the waiting loop notices it on its next pass.
        ''' </summary>
        Public Sub CancelHIDCommand()
            m_bIsCancel = True
        End Sub

        ''' <summary>
        ''' True while any command method runs, including nested calls made from DoEvents.
        ''' </summary>
        Public ReadOnly Property IsBusy() As Boolean
            Get
                Return (0 <> m_iBusy)
            End Get
        End Property

        ''' <summary>
        ''' Command 4. The reply bytes are decoded with the default ANSI code page; returns Nothing
        ''' on failure or on an empty reply.
        ''' </summary>
        Public Function GetHIDVersion() As String
            '// USB300 CMD 4
            Dim bData() As Byte = Nothing
            Dim szVersion As String = Nothing
            If SendHIDCMD(&H4, Nothing, bData) Then
                Dim iDataLen As Integer
                iDataLen = BytesSize(bData)
                If iDataLen > 0 Then
                    '// USB300 尾部有多餘的 0x00
                    If 0 = bData(iDataLen - 1) Then
                        iDataLen -= 1
                    End If
                End If
                If iDataLen > 0 Then
                    szVersion = Encoding.Default.GetString(bData, 0, iDataLen)
                End If
            End If
            Return szVersion
        End Function

        ''' <summary>
        ''' Command 1 with the baud as four big-endian bytes: 19200 = 0x00004B00 gives 00 00 4B 00.
        ''' The value is recorded only when the device acknowledges.
        ''' </summary>
        Public Function SetHIDBaudrate(ByVal iBaudrate As Integer) As Boolean
            Dim bOK As Boolean
            Dim bParams(0 To 3) As Byte, iValue As Integer
            iValue = iBaudrate
            For iIndex As Integer = 3 To 0 Step -1
                bParams(iIndex) = CByte(iValue And &HFF)
                iValue >>= 8
            Next
            bOK = SendHIDCMD( _
                &H1, _
                bParams)
            If bOK Then
                m_iBaudrate = iBaudrate
            End If
            Return bOK
        End Function

        ' //CMD 2
        Public Function SetUSB300KeyCode(ByVal bASCII As Byte, ByVal bKeyCode As Byte, ByVal bShift As Byte) As Boolean
            ' Command 2 with three bytes, in this order: the ASCII code, the key code and the
            ' shift value.
            Dim bParams(0 To 2) As Byte
            bParams(0) = bASCII
            bParams(1) = bKeyCode
            bParams(2) = bShift
            Return SendHIDCMD( _
                &H2, _
                bParams)
        End Function

        ' //CMD 3
        Public Function SetUSB300IODirect(ByVal bSerial As USB300SerialDirectConstants, ByVal bPS2 As USB300PS2DirectConstants, ByVal bHIDEx As USB300HIDDirectConstants) As Boolean
            Dim bData(0 To 0) As Byte
            ' Packs the three directions into bits 0 to 2: serial in bit 0, PS2 in bit 1, HIDEx in
            ' bit 2. Example: serial to HIDEx (1), PS2 to keyboard (1) and HIDEx to PS2 (0) give 1
            ' + 2 + 0 = 3, sent as command 3.
            bData(0) = CByte((CInt(bSerial) And USB300_SERIALTO_HIDEX) + ((CInt(bPS2) And USB300_PS2TO_KEYBD) << 1) + ((CInt(bHIDEx) And USB300_HIDEXTO_SERIAL) << 2))
            Return SendHIDCMD( _
                &H3, _
                bData)
        End Function

        ' //CMD 5
        Public Function GetUSB300IODirect(ByRef bSerial As USB300SerialDirectConstants, ByRef bPS2 As USB300PS2DirectConstants, ByRef bHIDEx As USB300HIDDirectConstants) As Boolean
            ' Command 5. Bit 0x10 of the first reply byte sets the keyboard flag. When bit 0 is
            ' clear, the outputs get the fixed serial-to-keyboard combination whatever bits 1 and
            ' 2 say; when set, bit 1 picks PS2 to keyboard and bit 2 HIDEx to serial. Example:
            ' 0x13 gives keyboard present, serial to HIDEx, PS2 to keyboard, HIDEx to PS2. The
            ' outputs are untouched on failure or an empty reply.
            Dim bOK As Boolean, bData() As Byte = Nothing
            bOK = SendHIDCMD(&H5, Nothing, bData)
            If bOK Then
                If (BytesSize(bData) > 0) Then
                    If CBool(bData(0) And &H10) Then
                        m_bIsKeyboardExist = True
                    Else
                        m_bIsKeyboardExist = False
                    End If
                    If Not CBool(bData(0) And USB300_SERIALTO_HIDEX) Then
                        bSerial = USB300SerialDirectConstants.USB300_SERIALTO_KEYBD
                        bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                        bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                    Else
                        bSerial = USB300SerialDirectConstants.USB300_SERIALTO_HIDEX
                        If Not CBool(bData(0) And &H2) Then
                            bPS2 = USB300PS2DirectConstants.USB300_PS2TO_HIDEX
                        Else
                            bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                        End If
                        If Not CBool(bData(0) And &H4) Then
                            bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_PS2
                        Else
                            bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                        End If

                    End If
                End If
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' Command 0xCB. Its first reply byte becomes the payload limit for register transfers, and
        ''' no reply resets the limit to 12. The 50 ms sleep follows every call, so it also gives
        ''' the pause that the retry paths in PortOpen rely on.
        ''' </summary>
        Public Function USB300DiscardBuffer() As Boolean
            Dim bOK As Boolean, bData() As Byte = Nothing
            bOK = SendHIDCMD(&HCB, Nothing, bData)
            If bData IsNot Nothing AndAlso bData.Length > 0 Then
                m_iMaxCommandDataSize = bData(0)
            Else
                m_iMaxCommandDataSize = DEFAULT_MAX_CMD_DATA_SIZE
            End If
            System.Threading.Thread.Sleep(50)
            Return bOK
        End Function

        ''' <summary>
        ''' Reads iLength bytes of device registers into bBuffer at iOffset with command 9, in
        ''' chunks of m_iMaxCommandDataSize - 3 bytes. Each request carries the start register's low
        ''' byte, then its high byte, then the chunk length. Example: a limit of 12 gives 9-byte
        ''' chunks, so 20 bytes from register 0x0100 take requests for 0x0100 (9), 0x0109 (9) and
        ''' 0x0112 (2).
        ''' </summary>
        Public Function USB300GetRegister(ByVal iRegister As Integer, ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Boolean
            Dim bOK As Boolean
            If (m_iMaxCommandDataSize > 3) AndAlso (Nothing IsNot bBuffer) Then
                Dim iDataSize As Integer
                iDataSize = m_iMaxCommandDataSize - 3
                Dim bData() As Byte, bParams(0 To 2) As Byte, iCurLen As Integer, iCurReg As Integer, iIndex As Integer
                For iIndex = 0 To iLength - 1 Step iDataSize
                    iCurLen = iLength - iIndex
                    If iCurLen > iDataSize Then iCurLen = iDataSize
                    iCurReg = iRegister + iIndex
                    bParams(0) = CByte(iCurReg And &HFF)
                    bParams(1) = CByte((iCurReg >> 8) And &HFF)
                    bParams(2) = CByte(iCurLen)
                    bData = Nothing
                    bOK = SendHIDCMD(&H9, bParams, bData)
                    ' A reply that is not exactly the requested length stops the loop while bOK
                    ' keeps the command's result, so the call can return True with only part of
                    ' the buffer filled. A chunk that would not fit in bBuffer returns False. A
                    ' zero length, a limit of 3 or less, or a Nothing buffer also return False.
                    If bOK AndAlso (Nothing IsNot bData) AndAlso (bData.Length = iCurLen) Then
                        If (iOffset + iIndex + iCurLen) > bBuffer.Length Then
                            bOK = False
                            Exit For
                        End If
                        Array.Copy(bData, 0, bBuffer, iOffset + iIndex, iCurLen)
                    Else
                        Exit For
                    End If
                Next
                bData = Nothing
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' Writes with command 10, chunked as in USB300GetRegister. Each frame is address low,
        ''' address high, length, then the data, so a full chunk fills exactly m_iMaxCommandDataSize
        ''' bytes and the last, shorter chunk gets a smaller array. Stops at the first failed
        ''' command.
        ''' </summary>
        Public Function USB300SetRegister(ByVal iRegister As Integer, ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Boolean
            Dim bOK As Boolean
            If (m_iMaxCommandDataSize > 3) AndAlso (Nothing IsNot bBuffer) Then
                Dim iDataSize As Integer
                iDataSize = m_iMaxCommandDataSize - 3
                Dim bData() As Byte, iCurLen As Integer, iCurReg As Integer, iIndex As Integer
                ReDim bData(0 To iDataSize + 2)
                For iIndex = 0 To iLength - 1 Step iDataSize
                    iCurLen = iLength - iIndex
                    If iCurLen > iDataSize Then
                        iCurLen = iDataSize
                    Else
                        ReDim bData(0 To iCurLen + 2)
                    End If
                    If (iOffset + iIndex + iCurLen) > bBuffer.Length Then
                        bOK = False
                        Exit For
                    End If
                    iCurReg = iRegister + iIndex
                    bData(0) = CByte(iCurReg And &HFF)
                    bData(1) = CByte((iCurReg >> 8) And &HFF)
                    bData(2) = CByte(iCurLen)
                    Array.Copy(bBuffer, iOffset + iIndex, bData, 3, iCurLen)
                    bOK = SendHIDCMD(&HA, bData)
                    If Not bOK Then Exit For
                Next
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' Command 11 with only the low bit of iFlashPage, so page 2 sends 0 and page 3 sends 1.
        ''' </summary>
        Public Function USB300EraseFlash(ByVal iFlashPage As Integer) As Boolean
            Dim bParams() As Byte = Nothing
            Dim bData() As Byte = Nothing
            ReDim bParams(0 To 0)
            bParams(0) = CByte(iFlashPage And &H1)
            Dim bOK As Boolean
            bOK = SendHIDCMD( _
                &HB, _
                bParams, _
                bData)
            Return bOK
        End Function

        Public ReadOnly Property USB300IsKeyboardExist() As Boolean
            Get
                Return m_bIsKeyboardExist
            End Get
        End Property

#End Region

#Region " HIDIO Control Property and Method "

        ''' <summary>
        ''' AddNewUSBID and DeviceIsUSBID both depend on ghidAddNewUSBID being exported, and need a
        ''' created native handle but not an open port.
        ''' </summary>
        Public Function AddNewUSBID(ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsCanAddNewUSBID And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.AddNewUSBID( _
                    m_hGHID, _
                    dwVendorID, _
                    dwProductID)
            End If
            Return bOK
        End Function

        Public Function DeviceIsUSBID(ByVal szDevice As String, ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsCanAddNewUSBID And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.DeviceIsUSBID( _
                    m_hGHID, _
                    szDevice, _
                    dwVendorID, _
                    dwProductID)
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' The device-info calls depend on ghidGetDeviceUSBID being exported. Without it the IDs
        ''' are left unchanged and the string calls return Nothing.
        ''' </summary>
        Public Function GetDeviceUSBID(ByVal szDevice As String, ByRef pdwVendorID As Integer, ByRef pdwProductID As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsCanGetUSBInfo And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.GetDeviceUSBID( _
                    m_hGHID, _
                    szDevice, _
                    pdwVendorID, _
                    pdwProductID)
            End If
            Return bOK
        End Function

        Public Function GetDeviceManufacturer(ByVal szDevice As String) As String
            Dim szManufacturer As String = Nothing
            If m_bIsCanGetUSBInfo And Nothing <> m_hGHID Then
                szManufacturer = m_hHIDIOLib.GetDeviceManufacturer( _
                    m_hGHID, _
                    szDevice)
            End If
            Return szManufacturer
        End Function

        Public Function GetDeviceProduct(ByVal szDevice As String) As String
            Dim szProduct As String = Nothing
            If m_bIsCanGetUSBInfo And Nothing <> m_hGHID Then
                szProduct = m_hHIDIOLib.GetDeviceProduct( _
                    m_hGHID, _
                    szDevice)
            End If
            Return szProduct
        End Function

        Public Function GetDeviceSerialNumber(ByVal szDevice As String) As String
            Dim szSerialNumber As String = Nothing
            If m_bIsCanGetUSBInfo And Nothing <> m_hGHID Then
                szSerialNumber = m_hHIDIOLib.GetDeviceSerialNumber( _
                    m_hGHID, _
                    szDevice)
            End If
            Return szSerialNumber
        End Function

        ''' <summary>
        ''' The report and feature calls, the input-buffer count, indexed strings and FlushQueue are
        ''' enabled only when ghidFlushQueue is exported. The buffer and its range go to the native
        ''' side unchanged.
        ''' </summary>
        Public Function GetInputReport(ByRef bBuffer() As Byte, ByVal dwStart As Integer, ByVal dwSize As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.GetInputReport( _
                    m_hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End If
            Return bOK
        End Function

        '/*  All outputreport commands with code attribute set to "Write" should use this function
        Public Function SetOutputReport(ByVal bBuffer() As Byte, ByVal dwStart As Integer, ByVal dwSize As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.SetOutputReport( _
                    m_hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End If
            Return bOK
        End Function

        Public Function GetFeature(ByRef bBuffer() As Byte, ByVal dwStart As Integer, ByVal dwSize As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.GetFeature( _
                    m_hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End If
            Return bOK
        End Function

        Public Function SetFeature(ByVal bBuffer() As Byte, ByVal dwStart As Integer, ByVal dwSize As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.SetFeature( _
                    m_hGHID, _
                    bBuffer, _
                    dwStart, _
                    dwSize)
            End If
            Return bOK
        End Function

        Public Function GetNumberInputBuffers(ByRef pdwNumberOfBuffer As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.GetNumberInputBuffers( _
                    m_hGHID, _
                    pdwNumberOfBuffer)
            End If
            Return bOK
        End Function

        Public Function SetNumberInputBuffers(ByVal dwNumberOfBuffer As Integer) As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.SetNumberInputBuffers( _
                    m_hGHID, _
                    dwNumberOfBuffer)
            End If
            Return bOK
        End Function

        Public Function GetIndexedString(ByVal dwStringIndex As Integer) As String
            Dim szStringBuffer As String = Nothing
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                szStringBuffer = m_hHIDIOLib.GetIndexedString( _
                    m_hGHID, _
                    dwStringIndex)
            End If
            Return szStringBuffer
        End Function

        Public Function FlushQueue() As Boolean
            Dim bOK As Boolean = False
            If m_bIsHIDStandardIOSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.FlushQueue( _
                    m_hGHID)
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' Available only when ghidCheckDevicesIsChanged is exported; bRaiseDeviceEvent is passed
        ''' through unchanged.
        ''' </summary>
        Public Function CheckDevicesIsChanged(ByVal bRaiseDeviceEvent As Boolean) As Boolean
            Dim bOK As Boolean = False
            If m_bIsCheckDevicesIsChangedSupported And Nothing <> m_hGHID Then
                bOK = m_hHIDIOLib.CheckDevicesIsChanged( _
                    m_hGHID, _
                    bRaiseDeviceEvent)
            End If
            Return bOK
        End Function

        ''' <summary>
        ''' Returns the flag and clears it, so each True is seen only once.
        ''' </summary>
        Public ReadOnly Property IsNewDevicePlugin() As Boolean
            Get
                Dim bOK As Boolean
                bOK = m_bIsNewDevicePlugin
                m_bIsNewDevicePlugin = False
                Return bOK
            End Get
        End Property

        ''' <summary>
        ''' Uses the native readiness call when ghidCheckDevicesIsChanged is exported, and falls
        ''' back to PortOpen otherwise.
        ''' </summary>
        Public ReadOnly Property IsHIDIOReady() As Boolean
            Get
                Dim bOK As Boolean
                If m_bIsCheckDevicesIsChangedSupported And Nothing <> m_hGHID Then
                    bOK = m_hHIDIOLib.IsHIDIOReady( _
                        m_hGHID)
                Else
                    bOK = PortOpen
                End If
                Return bOK
            End Get
        End Property

        ''' <summary>
        ''' After switching channel, a non-empty buffer on the new channel raises comEvReceive at
        ''' once, so a handler can drain data that arrived before the switch.
        ''' </summary>
        Public Property [IsHIDControlMode]() As Boolean
            Get
                Return m_bIsHIDControlMode
            End Get
            Set(ByVal Value As Boolean)
                m_bIsHIDControlMode = Value
                If InBufferCount > 0 Then
                    m_iCommEvent = IMSComm.CommEventConstants.comEvReceive
                    RaiseEvent OnComm(Me, Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reports False while a HID command runs, because the getter then falls through to the
        ''' Boolean default; otherwise it reports the mode flag.
        ''' </summary>
        Public ReadOnly Property IsHIDControlModeWorking() As Boolean
            Get
                If Not m_bIsSendCMD Then
                    Return m_bIsHIDControlMode
                End If
            End Get
        End Property

#Region " new HIDIO HID Property "

        ''' <summary>
        ''' Raw data-channel count with no command checks, unlike InBufferCount; 0 while closed.
        ''' </summary>
        Public ReadOnly Property BytesToRead() As Integer
            Get
                Dim iValue As Integer
                If PortOpen Then
                    iValue = m_hHIDIOLib.BytesToRead(m_hGHID)
                End If
                Return iValue
            End Get
        End Property

        Public ReadOnly Property BytesToWrite() As Integer
            Get
                Dim iValue As Integer
                If PortOpen Then
                    iValue = m_hHIDIOLib.BytesToWrite(m_hGHID)
                End If
                Return iValue
            End Get
        End Property

        ''' <summary>
        ''' The control counts read 0 unless control mode is on and no command is running.
        ''' </summary>
        Public ReadOnly Property BytesToReadCtrl() As Integer
            Get
                Dim iValue As Integer
                If PortOpen Then
                    If m_bIsHIDControlMode And Not m_bIsSendCMD Then
                        iValue = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)
                    End If
                End If
                Return iValue
            End Get
        End Property

        Public ReadOnly Property BytesToWriteCtrl() As Integer
            Get
                Dim iValue As Integer
                If PortOpen Then
                    If m_bIsHIDControlMode And Not m_bIsSendCMD Then
                        iValue = m_hHIDIOLib.BytesToWriteCtrl(m_hGHID)
                    End If
                End If
                Return iValue
            End Get
        End Property

        ''' <summary>
        ''' Data-channel version of Input, independent of IsHIDControlMode; it returns Nothing while
        ''' a GNet command owns the data channel.
        ''' </summary>
        Public ReadOnly Property DataInput() As Object
            Get
                Dim iInBufferCount As Integer, iReadLen As Integer
                Dim bData() As Byte
                Dim vData As Object = Nothing
                iReadLen = 0

                bData = Nothing
                If PortOpen And (Not m_bIsSendCMDToData) Then

                    iInBufferCount = m_hHIDIOLib.BytesToRead( _
                    m_hGHID)

                    If (iInBufferCount > m_iInputLen) And (0 <> m_iInputLen) Then
                        iInBufferCount = m_iInputLen
                    End If
                    If (0 < iInBufferCount) Then
                        ReDim bData(0 To iInBufferCount - 1)

                        iReadLen = m_hHIDIOLib.Read( _
                            m_hGHID, _
                            bData, _
                            0, _
                            bData.Length)
                        If 0 = iReadLen Then
                            bData = Nothing
                        Else
                            If iReadLen <> iInBufferCount Then
                                ReDim Preserve bData(0 To iReadLen - 1)
                            End If
                        End If
                    End If
                End If

                If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                    vData = bData
                Else
                    If (0 < iReadLen) Then
                        vData = Encoding.Default.GetString(bData)
                    End If
                End If
                Return vData
            End Get
        End Property

        ''' <summary>
        ''' Control-channel version of Input, independent of IsHIDControlMode and held off while any
        ''' HID or GNet command runs.
        ''' </summary>
        Public ReadOnly Property ControlInput() As Object
            Get
                Dim iInBufferCount As Integer, iReadLen As Integer
                Dim bData() As Byte
                Dim vData As Object = Nothing
                iReadLen = 0

                bData = Nothing
                If PortOpen And Not m_bIsSendCMD Then

                    iInBufferCount = m_hHIDIOLib.BytesToReadCtrl(m_hGHID)

                    If (iInBufferCount > m_iInputLen) And (0 <> m_iInputLen) Then
                        iInBufferCount = m_iInputLen
                    End If
                    If (0 < iInBufferCount) Then
                        ReDim bData(0 To iInBufferCount - 1)
                        iReadLen = m_hHIDIOLib.ReadCtrl( _
                            m_hGHID, _
                            bData, _
                            0, _
                            bData.Length)
                        If 0 = iReadLen Then
                            bData = Nothing
                        Else
                            If iReadLen <> iInBufferCount Then
                                ReDim Preserve bData(0 To iReadLen - 1)
                            End If
                        End If
                    End If
                End If

                If m_iInputMode = IMSComm.InputModeConstants.comInputModeBinary Then
                    vData = bData
                Else
                    If (0 < iReadLen) Then
                        vData = Encoding.Default.GetString(bData)
                    End If
                End If
                Return vData
            End Get
        End Property

        ''' <summary>
        ''' Data-channel write independent of IsHIDControlMode; the data is dropped silently while a
        ''' GNet command owns the data channel.
        ''' </summary>
        Public WriteOnly Property DataOutput() As Object
            Set(ByVal Value As Object)
                Dim iOutBufferCount As Integer
                Dim bData() As Byte
                bData = m_bVarToBytes(Value)
                iOutBufferCount = BytesSize(bData)
                If iOutBufferCount > 0 Then
                    If PortOpen And Not m_bIsSendCMDToData Then
                        m_hHIDIOLib.Write(m_hGHID, bData, 0, iOutBufferCount)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Control-channel write independent of IsHIDControlMode; the data is dropped silently
        ''' while any command runs.
        ''' </summary>
        Public WriteOnly Property ControlOutput() As Object
            Set(ByVal Value As Object)
                Dim iOutBufferCount As Integer
                Dim bData() As Byte
                bData = m_bVarToBytes(Value)
                iOutBufferCount = BytesSize(bData)
                If iOutBufferCount > 0 Then
                    If PortOpen Then
                        If Not m_bIsSendCMD Then
                            m_hHIDIOLib.WriteCtrl( _
                                m_hGHID, _
                                bData, _
                                0, _
                                iOutBufferCount)
                        End If
                    End If
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Sends a GNet text command framed as STX, command, optional checksum, CR on the current
        ''' channel, waits for a reply framed the same way, and returns its body in szResult. The
        ''' channel follows IsHIDControlMode; on the data channel, m_bIsSendCMDToData keeps the data
        ''' properties and read notifications away from the reply. Returns True only when a
        ''' CR-terminated reply arrived and, if bIsRxCheckSum is set, its checksum matched.
        ''' </summary>
        Public Function SendHIDGNetCmd(ByVal szCommand As String, ByVal bIsTxCheckSum As Boolean, ByRef szResult As String, ByVal bIsRxCheckSum As Boolean) As Boolean
            Dim bOK As Boolean, dwTxLen As Integer
            m_iBusy += 1
            szResult = Nothing
            ' A Nothing command, or a command already in progress, returns False without sending,
            ' though m_iBusy still counts the call.
            If Not m_bIsSendCMD Then
                If Nothing IsNot szCommand Then

                    m_bIsSendCMD = True
                    Try
                        If PortOpen Then
                            ' The channel is fixed for the whole command by IsHIDControlMode at
                            ' this moment.
                            Dim bReadCtrl As Boolean = m_bIsHIDControlMode
                            m_bIsSendCMDToData = Not bReadCtrl
                            m_bIsResultNAK = False
                            Dim iDataLen As Integer
                            Dim bResults() As Byte
                            Dim dwCheckSum As Integer
                            Dim bData() As Byte
                            Dim bReadCmd As Boolean
                            Dim iIndex As Integer, iCheckIndex As Integer
                            ' The transmit checksum is the low byte of the sum of the ANSI command
                            ' bytes, appended as two upper-case hex digits. Example: "AB" sums 65
                            ' + 66 = 131 = 0x83, giving STX "AB83" CR.
                            If bIsTxCheckSum Then
                                bData = Encoding.Default.GetBytes(szCommand)
                                dwTxLen = bData.Length
                                dwCheckSum = 0
                                For iIndex = 0 To dwTxLen - 1
                                    dwCheckSum = (dwCheckSum + bData(iIndex)) And &HFF '//用 And FF 來避免溢位
                                Next
                                '   STX + command + checksum + CR
                                szCommand = Chr(2) & szCommand & dwCheckSum.ToString("X").PadLeft(2, "0"c) & Chr(13)
                            Else
                                szCommand = Chr(2) & szCommand & Chr(13)
                            End If

                            ' The framed command is encoded again; after sending, bData is reused
                            ' as the receive accumulator.
                            bData = Encoding.Default.GetBytes(szCommand)
                            If bReadCtrl Then
                                m_hHIDIOLib.DiscardReadCtrlBuffer( _
                                    m_hGHID)
                                bOK = m_hHIDIOLib.WriteCtrl( _
                                    m_hGHID, _
                                    bData, _
                                    0, _
                                    bData.Length)
                            Else
                                m_hHIDIOLib.DiscardReadBuffer( _
                                    m_hGHID)
                                bOK = m_hHIDIOLib.Write( _
                                    m_hGHID, _
                                    bData, _
                                    0, _
                                    bData.Length)
                            End If

                            ' The wait starts from m_iTimeout, and the loop ends on cancel, on
                            ' timeout or at the CR of a complete reply.
                            If bOK Then
                                bOK = False
                                m_oTimeout.i = m_iTimeout
                                m_oTimeout.Reset()
                                bReadCmd = False
                                m_bIsCancel = False
                                bResults = Nothing
                                While (Not m_bIsCancel) And Not m_oTimeout.IsTimeout
                                    System.Threading.Thread.Sleep(1)
                                    System.Windows.Forms.Application.DoEvents()

                                    If bReadCtrl Then
                                        iDataLen = m_hHIDIOLib.BytesToReadCtrl( _
                                            m_hGHID)
                                    Else
                                        iDataLen = m_hHIDIOLib.BytesToRead( _
                                            m_hGHID)
                                    End If
                                    If 0 < iDataLen Then

                                        ' The receive array grows to the waiting byte count and is
                                        ' reused from pass to pass.
                                        If bResults Is Nothing OrElse bResults.Length < iDataLen Then
                                            ReDim bResults(0 To iDataLen - 1)
                                        End If
                                        m_oTimeout.i = 150 'reply per 150 msec timeout
                                        If bReadCtrl Then
                                            iDataLen = m_hHIDIOLib.ReadCtrl( _
                                                m_hGHID, _
                                                bResults, _
                                                0, _
                                                bResults.Length)
                                        Else
                                            iDataLen = m_hHIDIOLib.Read( _
                                                m_hGHID, _
                                                bResults, _
                                                0, _
                                                bResults.Length)
                                        End If

                                        ' Scans the received bytes. An STX (re)starts the body,
                                        ' dropping any bytes before it and any earlier partial
                                        ' body, and a CR ends the body. Other bytes after an STX
                                        ' are appended to bData, which grows by 16 bytes when
                                        ' full.
                                        For iIndex = 0 To iDataLen - 1
                                            If bResults(iIndex) = 2 Then    '// STX
                                                bReadCmd = True
                                                dwTxLen = 0
                                            Else
                                                If bReadCmd Then
                                                    If 13 = bResults(iIndex) Then    '// CR
                                                        bOK = True
                                                        ' With bIsRxCheckSum and more than two body bytes,
                                                        ' the last two bytes are read as a hex checksum of
                                                        ' the bytes before them. Example: body "AB83" sums
                                                        ' 65 + 66 = 0x83, matches "83", and szResult becomes
                                                        ' "AB". A mismatch gives False and no result, and
                                                        ' bodies of two bytes or fewer skip the check.
                                                        If (2 < dwTxLen) AndAlso bIsRxCheckSum Then
                                                            Dim szCheckSum As String
                                                            dwCheckSum = 0
                                                            For iCheckIndex = 0 To dwTxLen - 3
                                                                dwCheckSum = (dwCheckSum + bData(iCheckIndex)) And &HFF
                                                            Next
                                                            szCheckSum = Encoding.Default.GetString( _
                                                                bData, _
                                                                iCheckIndex, _
                                                                2)
                                                            If dwCheckSum = Val("&H" + szCheckSum + "&") Then
                                                                dwTxLen = dwTxLen - 2
                                                            Else
                                                                bOK = False
                                                                dwTxLen = 0
                                                            End If
                                                        End If
                                                        ' An empty body leaves szResult as Nothing even
                                                        ' though bOK is True.
                                                        If (0 < dwTxLen) Then
                                                            szResult = Encoding.Default.GetString(bData, 0, dwTxLen)
                                                        End If
                                                        Exit While
                                                    Else
                                                        If dwTxLen > UBound(bData) Then
                                                            ReDim Preserve bData(0 To dwTxLen + 8 * 2 - 1)
                                                        End If
                                                        bData(dwTxLen) = bResults(iIndex)
                                                        dwTxLen = dwTxLen + 1
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End While
                            End If
                        End If
                    Catch ex As Exception
#If DEBUG Then
                        System.Diagnostics.Debug.Print("SendHIDGNetCmd - " & ex.ToString)
#End If
                    End Try
                    ' Both flags are cleared after the Try, so the buffers and callbacks are
                    ' handed back even after an exception.
                    m_bIsSendCMDToData = False
                    m_bIsSendCMD = False
                End If
            End If
            m_iBusy -= 1
            Return bOK
        End Function

        ''' <summary>
        ''' Sends the fixed dump request STX 'Y' CR on the current channel, then collects every
        ''' arriving byte until cancel or timeout; no terminator ends the wait early. The first wait
        ''' uses m_iTimeout, and 250 is loaded into m_oTimeout on each arrival.
        ''' </summary>
        Public Function SendHIDGNetDumpCmd(ByRef bDumpBuffer() As Byte) As Boolean
            m_iBusy += 1
            bDumpBuffer = Nothing
            Dim bOK As Boolean
            If Not m_bIsSendCMD Then
                m_bIsSendCMD = True
                Try
                    If PortOpen Then
                        Dim bReadCtrl As Boolean
                        bReadCtrl = m_bIsHIDControlMode
                        m_bIsSendCMDToData = Not bReadCtrl
                        Dim iReadLen As Integer, bResults() As Byte
                        Dim iDataLen As Integer, bData() As Byte
                        ReDim bData(0 To 2)
                        bData(0) = 2   'STX
                        bData(1) = 89  'Y
                        bData(2) = 13  'CR
                        If bReadCtrl Then
                            m_hHIDIOLib.DiscardReadCtrlBuffer( _
                                m_hGHID)

                            bOK = m_hHIDIOLib.WriteCtrl( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length)
                        Else
                            m_hHIDIOLib.DiscardReadBuffer( _
                                m_hGHID)

                            bOK = m_hHIDIOLib.Write( _
                                m_hGHID, _
                                bData, _
                                0, _
                                bData.Length)
                        End If
                        iDataLen = 0
                        If bOK Then
                            bOK = False
                            m_oTimeout.i = m_iTimeout
                            m_oTimeout.Reset()

                            m_bIsCancel = False
                            bResults = Nothing
                            ReDim bData(0 To 512 - 1)
                            ' Polls for cancel and timeout with a 1 ms sleep and DoEvents between
                            ' passes, like the other command loops.
                            While (Not m_bIsCancel) And Not m_oTimeout.IsTimeout
                                If bReadCtrl Then
                                    iReadLen = m_hHIDIOLib.BytesToReadCtrl( _
                                        m_hGHID)
                                Else
                                    iReadLen = m_hHIDIOLib.BytesToRead( _
                                        m_hGHID)
                                End If

                                If iReadLen > 0 Then
                                    If iReadLen > BytesSize(bResults) Then
                                        ReDim bResults(0 To iReadLen - 1)
                                    End If
                                    m_oTimeout.i = 250
                                    If bReadCtrl Then
                                        iReadLen = m_hHIDIOLib.ReadCtrl( _
                                            m_hGHID, _
                                            bResults, _
                                            0, _
                                            bResults.Length)
                                    Else
                                        iReadLen = m_hHIDIOLib.Read( _
                                            m_hGHID, _
                                            bResults, _
                                            0, _
                                            bResults.Length)
                                    End If
                                    ' The accumulator starts at 512 bytes and grows to the new
                                    ' total plus 256 whenever it would fill.
                                    If (iDataLen + iReadLen) >= UBound(bData) Then
                                        ReDim Preserve bData(0 To iDataLen + iReadLen + 256)
                                    End If
                                    Array.Copy(bResults, 0, bData, iDataLen, iReadLen)
                                    iDataLen += iReadLen
                                End If
                                System.Threading.Thread.Sleep(1)
                                Try
                                    System.Windows.Forms.Application.DoEvents()
                                Catch ex As Exception
#If DEBUG Then
                                    System.Diagnostics.Debug.Print("SendHIDGNetDumpCmd - " & ex.ToString)
#End If
                                End Try
                            End While
                            ' Masking with &H7FFFFF80 clears the low seven bits, so the test
                            ' passes for 128 bytes or more: 127 gives 0, while 128 gives 128. Only
                            ' then is the data copied out and True returned.
                            If (iDataLen And &H7FFFFF80) > 0 Then  'at least 128 bytes
                                ReDim bDumpBuffer(0 To iDataLen - 1)
                                Array.Copy(bData, 0, bDumpBuffer, 0, iDataLen)
                                bOK = True
                            End If
                        End If
                    End If
                Catch ex As Exception
#If DEBUG Then
                    System.Diagnostics.Debug.Print("SendHIDGNetDumpCmd - " & ex.ToString)
#End If
                End Try
                m_bIsSendCMDToData = False
                m_bIsSendCMD = False
            End If
            m_iBusy -= 1
            Return bOK
        End Function

        ''' <summary>
        ''' Builds a CR-LF separated text block for a device name that IsMyCommPort accepts. It
        ''' lists the port with a USB300, ISP or PCR330 tag, the IDs as 0x plus four hex digits, the
        ''' manufacturer, product and serial number, and optionally the firmware version. Returns
        ''' Nothing for a name that IsMyCommPort rejects.
        ''' </summary>
        Public Function GetHIDInformation(ByVal szDevice As String, ByVal bIsGetVersion As Boolean) As String
            Dim szManufacturer As String, szProduct As String, szSerialNumber As String
            Dim iVid As Integer, iPid As Integer
            Dim szVersion As String
            Dim szHIDInfo As String = Nothing
            If IsMyCommPort(szDevice) Then
                szManufacturer = GetDeviceManufacturer(szDevice)
                szProduct = GetDeviceProduct(szDevice)
                szSerialNumber = GetDeviceSerialNumber(szDevice)
                ' The IDs stay 0 when USB info is not supported, which gives 0x0000 in the text.
                GetDeviceUSBID(szDevice, iVid, iPid)
                szHIDInfo = Nothing
                If DeviceIsUSBID(szDevice, GHID_DEFAULT_VID, GHID_DEFAULT_PID) Then
                    szHIDInfo = " (USB300)"
                ElseIf DeviceIsUSBID(szDevice, GHID_DEFAULT_VID, GHID_ISP_PID) Then
                    szHIDInfo = " (ISP)"
                ElseIf DeviceIsUSBID(szDevice, GHID_DEFAULT_VID, GHID_PCR330_PID) Then
                    szHIDInfo = " (PCR330)"
                End If
                szHIDInfo = "Port=" + szDevice + szHIDInfo + _
                             ControlChars.CrLf + _
                             "VendorID=0x" + iVid.ToString("X").PadLeft(4, "0"c) + _
                             ControlChars.CrLf + _
                             "ProductID=0x" + iPid.ToString("X").PadLeft(4, "0"c) + _
                             ControlChars.CrLf + _
                             "ManufacturerName=" + szManufacturer + _
                             ControlChars.CrLf + _
                             "ProductName=" + szProduct + _
                             ControlChars.CrLf + _
                             "SerialNumber=" + szSerialNumber
                ' The version is requested a second time if the first reply is empty. It needs an
                ' open USB300 device; otherwise the line ends up empty, because Trim of Nothing
                ' gives an empty string.
                If bIsGetVersion Then
                    szVersion = Trim(GetHIDVersion())
                    If Len(szVersion) = 0 Then
                        szVersion = Trim(GetHIDVersion())
                    End If
                    szHIDInfo = szHIDInfo + ControlChars.CrLf + "FirmwareVersion=" + szVersion
                End If
            End If
            Return szHIDInfo
        End Function

#End Region

#Region " GNet UHF Protocol Function "

        ''' <summary>
        ''' Starting reply wait for the command methods, read at the start of each command.
        ''' </summary>
        Public Property Timeout() As Integer
            Get
                Return m_iTimeout
            End Get
            Set(ByVal Value As Integer)
                m_iTimeout = Value
            End Set
        End Property

        Public ReadOnly Property USB300IsUSB300CmdSetSupported() As Boolean
            Get
                Return m_bIsUSB300CmdSetEnabled
            End Get
        End Property

        ''' <summary>
        ''' Current register payload limit: 12 until a discard command reports the device's own
        ''' value.
        ''' </summary>
        Public ReadOnly Property USB300MaxCommandDataSize() As Integer
            Get
                Return m_iMaxCommandDataSize
            End Get
        End Property

#End Region

    End Class

End Namespace
