' Adapts a GHIDIO HID device to the IMSComm serial-port interface, forwarding its properties and
' I/O to the wrapped object and adding behaviour in a few places. Port names may carry a display
' suffix: the prefix constructor splits a name such as "COM (Name)" into a bare port part, which
' becomes the device prefix, and a template holding {Name}. Enumeration and plug-in events fill
' that template with the device product string and remember the mapping, so removal events report
' the same decorated name. RTS is tied to USB300 routing: opening the port, setting RTSEnable, or
' writing while RTS is off all go through SetRTSEnable. GHIDIO events are re-raised as OnComm and
' OnPort.
Imports System.Collections.Generic

Namespace CYTEREN.UHF
<DebuggerNonUserCode()>
Public Class GHIDComm
    Implements IMSComm

    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive the device's OnComm and OnDevice
    ''' events.
    ''' </summary>
    Private WithEvents m_oGHIDIO As GHIDIO
    ''' <summary>
    ''' Suffix template containing {Name}, appended to a bare port name by GetPortName; it stays
    ''' Nothing unless the prefix constructor found a placeholder, and then names are not decorated.
    ''' </summary>
    Private m_szPortNameFormat As String = Nothing
    ''' <summary>
    ''' Set by SetRTSEnable to record whether the routing it chose sends HID-ex traffic toward PS2.
    ''' </summary>
    Private m_bIsCommInPS2 As Boolean
    ''' <summary>
    ''' Cache of the settings string, filled by the Settings getter when empty and overwritten by
    ''' the setter.
    ''' </summary>
    Private m_szSettings As String
    ''' <summary>
    ''' Maps a bare port name to the decorated name GetPortName built for it, so remove events can
    ''' report the name the plug-in event used.
    ''' </summary>
    Private m_szPorNameList As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Public Sub New(oGHIDIO As GHIDIO)
        m_oGHIDIO = oGHIDIO
    End Sub

    ''' <summary>
    ''' Example: "COM (Name)" gives port "COM" and suffix " (Name)", rewritten to " ({Name})" and
    ''' kept as the template. A prefix with no space or bracket equals its port part, so no template
    ''' is set; a Nothing prefix yields a Nothing DevicePrefix.
    ''' </summary>
    Public Sub New(szDevicePrefix As String)
        Me.New(New GHIDIO)

        Dim szCommPort As String = GetCommPort(szDevicePrefix)
        If Not szCommPort Is Nothing AndAlso Not szDevicePrefix Is Nothing AndAlso String.Compare(szDevicePrefix, szCommPort) <> 0 Then
            Dim szName As String = szDevicePrefix.Substring(szCommPort.Length)
            ' A suffix that already holds {Name} is used as is; otherwise a literal (Name),
            ' checked before [Name] and matched case-insensitively, is turned into the
            ' placeholder.
            If -1 = szName.IndexOf("{Name}", StringComparison.OrdinalIgnoreCase) Then
                If Not -1 = szName.IndexOf("(Name)", StringComparison.OrdinalIgnoreCase) Then
                    szName = Replace(szName, "(Name)", "({Name})", , , CompareMethod.Text)
                ElseIf Not -1 = szName.IndexOf("[Name]", StringComparison.OrdinalIgnoreCase) Then
                    szName = Replace(szName, "[Name]", "[{Name}]", , , CompareMethod.Text)
                End If
            End If

            ' A suffix with no placeholder after rewriting is dropped, leaving names undecorated.
            If Not -1 = szName.IndexOf("{Name}", StringComparison.OrdinalIgnoreCase) Then
                m_szPortNameFormat = szName
            End If
        End If

        ' The device always gets the bare port part, never the decorated text.
        m_oGHIDIO.DevicePrefix = szCommPort
    End Sub

    Public Sub New()
        Me.New(New GHIDIO)
    End Sub

    ''' <summary>
    ''' Cuts at the first space; only when there is none, at the first "("; only when neither
    ''' exists, at the first "[". "HID[Reader]" gives "HID", "COM3" is returned unchanged, Nothing
    ''' stays Nothing.
    ''' </summary>
    Shared Private Function GetCommPort(szPortName As String) As String
        If Not szPortName Is Nothing Then
            Dim i As Integer = szPortName.IndexOf(" ")
            If i = -1 Then
                i = szPortName.IndexOf("(")
                If i = -1 Then
                    i = szPortName.IndexOf("[")
                End If
            End If

            If Not i = -1 Then
                szPortName = szPortName.Substring(0, i)
            End If
        End If

        Return szPortName
    End Function

    ''' <summary>
    ''' Example: template " ({Name})" and product "  Reader " (trimmed to "Reader") turn "HID1" into
    ''' "HID1 (Reader)" and record HID1 -&gt; "HID1 (Reader)". With no template, or a Nothing or
    ''' blank product, the input is returned unchanged and nothing is recorded.
    ''' </summary>
    Private Function GetPortName(szCommPort As String) As String
        If Not m_szPortNameFormat Is Nothing Then
            Dim szProduct As String = m_oGHIDIO.GetDeviceProduct(szCommPort)

            If Not szProduct Is Nothing Then
                szProduct = Trim(szProduct)
                If szProduct.Length > 0 Then
                    Dim szPrevPort As String = szCommPort

                    Dim szPortName As String = Replace(m_szPortNameFormat, "{Name}", szProduct, , , CompareMethod.Text)
                    szCommPort &= szPortName

                    With m_szPorNameList
                        ' An existing entry is removed first because Dictionary.Add throws on a
                        ' duplicate key, which repeated enumeration or a second plug-in of the
                        ' same port would otherwise cause.
                        If .Count > 0 AndAlso .ContainsKey(szPrevPort) Then
                            .Remove(szPrevPort)
                        End If
                        .Add(szPrevPort, szCommPort)
                    End With
                End If
            End If
        End If

        Return szCommPort
    End Function

    Public ReadOnly Property GHIDIO As GHIDIO
        Get
            Return m_oGHIDIO
        End Get
    End Property

    Public Property [Break] As Boolean Implements IMSComm.Break
        Get
            Return m_oGHIDIO.Break
        End Get
        Set(value As Boolean)
            m_oGHIDIO.Break = value
        End Set
    End Property

    Public ReadOnly Property CDHolding As Boolean Implements IMSComm.CDHolding
        Get
            Return m_oGHIDIO.CDHolding
        End Get
    End Property

    Public Property CommPort As String Implements IMSComm.CommPort
        Get
            Return m_oGHIDIO.CommPort
        End Get
        Set(value As String)
            m_oGHIDIO.CommPort = value
        End Set
    End Property

    Public ReadOnly Property CTSHolding As Boolean Implements IMSComm.CTSHolding
        Get
            Return m_oGHIDIO.CTSHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding As Boolean Implements IMSComm.DSRHolding
        Get
            Return m_oGHIDIO.DSRHolding
        End Get
    End Property

    Public Property DTREnable As Boolean Implements IMSComm.DTREnable
        Get
            Return m_oGHIDIO.DTREnable
        End Get
        Set(value As Boolean)
            m_oGHIDIO.DTREnable = value
        End Set
    End Property

    Public Property EOFEnable As Boolean Implements IMSComm.EOFEnable
        Get
            Return m_oGHIDIO.EOFEnable
        End Get
        Set(value As Boolean)
            m_oGHIDIO.EOFEnable = value
        End Set
    End Property

    Public Property HandShaking As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return m_oGHIDIO.HandShaking
        End Get
        Set(value As IMSComm.HandshakeConstants)
            m_oGHIDIO.HandShaking = value
        End Set
    End Property

    Public Property InBufferCount As Integer Implements IMSComm.InBufferCount
        Get
            Return m_oGHIDIO.InBufferCount
        End Get
        Set(value As Integer)
            m_oGHIDIO.InBufferCount = value
        End Set
    End Property

    Public Property InBufferSize As Integer Implements IMSComm.InBufferSize
        Get
            Return m_oGHIDIO.InBufferSize
        End Get
        Set(value As Integer)
            m_oGHIDIO.InBufferSize = value
        End Set
    End Property

    Public Function Read(bBuffer() As Byte, iOffset As Integer, iLength As Integer) As Integer Implements IMSComm.Read
        Return m_oGHIDIO.Read(bBuffer, iOffset, iLength)
    End Function

    Public ReadOnly Property Input As Object Implements IMSComm.Input
        Get
            Return m_oGHIDIO.Input
        End Get
    End Property

    Public Property InputLen As Integer Implements IMSComm.InputLen
        Get
            Return m_oGHIDIO.InputLen
        End Get
        Set(value As Integer)
            m_oGHIDIO.InputLen = value
        End Set
    End Property

    Public Property InputMode As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_oGHIDIO.InputMode
        End Get
        Set(ByVal value As IMSComm.InputModeConstants)
            m_oGHIDIO.InputMode = value
        End Set
    End Property


    Public Property NullDiscard As Boolean Implements IMSComm.NullDiscard
        Get
            Return m_oGHIDIO.NullDiscard
        End Get
        Set(value As Boolean)
            m_oGHIDIO.NullDiscard = value
        End Set
    End Property

    Public Property OutBufferCount As Integer Implements IMSComm.OutBufferCount
        Get
            Return m_oGHIDIO.OutBufferCount
        End Get
        Set(value As Integer)
            m_oGHIDIO.OutBufferCount = value
        End Set
    End Property

    Public Property OutBufferSize As Integer Implements IMSComm.OutBufferSize
        Get
            Return m_oGHIDIO.OutBufferSize
        End Get
        Set(value As Integer)
            m_oGHIDIO.OutBufferSize = value
        End Set
    End Property
    ''' <summary>
    ''' Raising RTS first lets SetRTSEnable route the device before bytes go out; if routing fails
    ''' RTSEnable stays False, the write still happens, and the next write tries routing again.
    ''' </summary>
    Public Function Write(bBuffer() As Byte, iOffset As Integer, iLength As Integer) As Integer Implements IMSComm.Write
        If Not RTSEnable Then
            RTSEnable = True
        End If

        Return m_oGHIDIO.Write(bBuffer, iOffset, iLength)
    End Function

    Public WriteOnly Property Output As Object Implements IMSComm.Output
        Set(value As Object)
            ' Same RTS routing step as Write, applied before the value is handed to the device.
            If Not RTSEnable Then
                RTSEnable = True
            End If

            m_oGHIDIO.Output = value
        End Set
    End Property

    Public Property ParityReplace As String Implements IMSComm.ParityReplace
        Get
            Return m_oGHIDIO.ParityReplace
        End Get
        Set(value As String)
            m_oGHIDIO.ParityReplace = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False without touching the device when the USB300 command set is unsupported.
    ''' Enabling sends serial and PS2 input to HID-ex and HID-ex output to serial, or to PS2 when a
    ''' keyboard exists; disabling restores the device's default directions.
    ''' </summary>
    Private Function SetRTSEnable(ByVal bIsEnable As Boolean) As Boolean
        Dim bRet As Boolean
        Dim oHIDDevice As GHIDIO = m_oGHIDIO

        If oHIDDevice.USB300IsUSB300CmdSetSupported Then
            ' Break is forced off while the routing command is sent and restored afterwards,
            ' whatever the outcome.
            Dim bLastBreak As Boolean = oHIDDevice.Break
            oHIDDevice.Break = False

            Dim usbSerialDirectTo As GHIDIO.USB300SerialDirectConstants
            Dim usbPS2DirectTo As GHIDIO.USB300PS2DirectConstants
            Dim usbHIDExDirectTo As GHIDIO.USB300HIDDirectConstants

            If bIsEnable Then
                usbSerialDirectTo = GHIDIO.USB300SerialDirectConstants.USB300_SERIALTO_HIDEX
                usbPS2DirectTo = GHIDIO.USB300PS2DirectConstants.USB300_PS2TO_HIDEX
                usbHIDExDirectTo = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL

                If oHIDDevice.USB300IsKeyboardExist Then
                    usbHIDExDirectTo = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_PS2
                End If
            Else
                usbSerialDirectTo = oHIDDevice.USB300DefaultSerialTo
                usbPS2DirectTo = oHIDDevice.USB300DefaultPS2To
                usbHIDExDirectTo = oHIDDevice.USB300DefaultHIDExTo
            End If

            ' Up to three attempts; after each failure the USB300 buffer is discarded and the
            ' thread waits 100 ms, so the result is that of the last attempt.
            For i As Integer = 1 To 3
                bRet = oHIDDevice.SetUSB300IODirect(usbSerialDirectTo, usbPS2DirectTo, usbHIDExDirectTo)
                If bRet Then
                    Exit For
                End If

                oHIDDevice.USB300DiscardBuffer()
                Threading.Thread.Sleep(100)
            Next

            ' The flag follows the intended routing, even when every attempt failed.
            m_bIsCommInPS2 = False

            If bIsEnable Then
                If oHIDDevice.USB300IsKeyboardExist Then
                    m_bIsCommInPS2 = True
                End If
            Else
                ' When disabling, PS2 also counts if the device's default HID-ex target is PS2.
                If oHIDDevice.USB300IsKeyboardExist OrElse oHIDDevice.USB300DefaultHIDExTo = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_PS2 Then
                    m_bIsCommInPS2 = True
                End If
            End If

            oHIDDevice.Break = bLastBreak
        End If

        Return bRet
    End Function

    Public Property PortOpen As Boolean Implements IMSComm.PortOpen
        Get
            Return m_oGHIDIO.PortOpen
        End Get
        Set(value As Boolean)
            ' Closing only acts on an open port; opening reapplies the current RTSEnable routing
            ' to the device, ignoring whether that command succeeded.
            With m_oGHIDIO
                If Not value Then
                    If .PortOpen Then
                        .PortOpen = False
                    End If
                End If

                If value Then
                    .PortOpen = True
                    SetRTSEnable(RTSEnable)
                End If
            End With
        End Set
    End Property

    Public Property RThreshold As Integer Implements IMSComm.RThreshold
        Get
            Return m_oGHIDIO.RThreshold
        End Get
        Set(value As Integer)
            m_oGHIDIO.RThreshold = value
        End Set
    End Property

    Public Property RTSEnable As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_oGHIDIO.RTSEnable
        End Get
        Set(value As Boolean)
            ' Acts only on a real change, and stores the new value only after SetRTSEnable
            ' succeeds, so without USB300 support the value cannot change here.
            With m_oGHIDIO
                If .RTSEnable <> value Then
                    If SetRTSEnable(value) Then
                        .RTSEnable = value
                    End If
                End If
            End With
        End Set
    End Property

    Public Property Settings As String Implements IMSComm.Settings
        Get
            ' Len treats Nothing as length 0, so the first read fills the cache; the getter still
            ' returns the device's live value, not the cache.
            If Len(m_szSettings) = 0 Then
                m_szSettings = m_oGHIDIO.Settings
            End If
            Return m_oGHIDIO.Settings
        End Get
        Set(value As String)
            m_oGHIDIO.Settings = value
            m_szSettings = value
        End Set
    End Property

    Public Property SThreshold As Integer Implements IMSComm.SThreshold
        Get
            Return m_oGHIDIO.SThreshold
        End Get
        Set(value As Integer)
            m_oGHIDIO.SThreshold = value
        End Set
    End Property

    Public ReadOnly Property CommEvent As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_oGHIDIO.CommEvent
        End Get
    End Property

    Public Function IsMyCommPort(szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        ' Strips any display suffix so a decorated name from EnumCommPort matches the device's
        ' bare name.
        szPortName = GetCommPort(szPortName)
        Return m_oGHIDIO.IsMyCommPort(szPortName)
    End Function

    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        Return m_oGHIDIO.NumberOfCommPorts()
    End Function
    Public Function EnumCommPort(Index As Integer) As String Implements IMSComm.EnumCommPort
        ' Returns the decorated name and, as a side effect, records its mapping for later remove
        ' events.
        Return GetPortName(m_oGHIDIO.EnumCommPort(Index))
    End Function
    Public Function EnumCommPortEx(Index As Integer) As String Implements IMSComm.EnumCommPortEx
        ' Returns the device's own text for the index, without decoration.
        Return m_oGHIDIO.EnumCommPortEx(Index)
    End Function
    Public Function EnumCommPortEx(Index As String) As String Implements IMSComm.EnumCommPortEx
        ' A decorated name is cut back to its port part before the lookup.
        Index = GetCommPort(Index)
        Return m_oGHIDIO.EnumCommPortEx(Index)
    End Function
    Private Sub m_oGHIDComm_OnComm(Sender As Object, e As EventArgs) Handles m_oGHIDIO.OnComm
        ' Event arguments are dropped; listeners get only this wrapper as sender.
        RaiseEvent OnComm(Me)
    End Sub

    ''' <summary>
    ''' On plug-in the name is decorated and recorded; on other events the recorded decorated name
    ''' is looked up and its entry removed. Any error while naming falls back to the raw device
    ''' name.
    ''' </summary>
    Private Sub m_oGHIDComm_OnDevice(Sender As Object, e As GHIDIO.OnDeviceEventArgs) Handles m_oGHIDIO.OnDevice
        Dim szPorttName As String
        Try
            If e.Event = GHIDIO.DeviceEventConstants.DevicePlugin Then
                szPorttName = GetPortName(e.DeviceName)
            Else
                szPorttName = e.DeviceName
                With m_szPorNameList
                    If .Count > 0 AndAlso .ContainsKey(szPorttName) Then
                        Dim szPrevPort As String = szPorttName
                        szPorttName = .Item(szPorttName)
                        .Remove(szPrevPort)
                    End If
                End With
            End If
        Catch ex As Exception
            szPorttName = e.DeviceName
        End Try

        Try
            ' Device event values other than the three listed raise nothing; exceptions thrown by
            ' OnPort listeners are printed to the debug output and not passed on.
            Select Case e.Event
                Case GHIDIO.DeviceEventConstants.DevicePlugin
                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvPlugin, szPorttName)
                Case GHIDIO.DeviceEventConstants.DeviceRemove
                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemove, szPorttName)
                Case GHIDIO.DeviceEventConstants.DeviceRemoveClosed
                    RaiseEvent OnPort(Me, IMSComm.CommPortEventConstants.comEvRemoveClosed, szPorttName)
            End Select
        Catch ex As Exception
            Debug.Print("GHIDComm_OnDevice: " & ex.ToString)
        End Try
    End Sub
End Class
End Namespace
