Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Text

Namespace com.cyteren
<System.Diagnostics.DebuggerNonUserCode()> _
Partial Friend Class GNetPlus
	Inherits Component
	Implements IMSComm

#Region "Utilities"
	''' <summary>
	''' Returns the process id and the managed thread id joined by a dot, for example "1234.7", so
	''' log lines from different threads and processes can be told apart.
	''' </summary>
	Protected Function GetCurrentProccessThreadID() As String
		Return "" & System.Diagnostics.Process.GetCurrentProcess.Id & "." & System.Threading.Thread.CurrentThread.ManagedThreadId
	End Function

	''' <summary>
	''' Holds wait handles that must be woken when the Windows Forms application exits. A receive
	''' thread blocked in WaitOne sees the handle signalled, then reads IsApplicationExited and
	''' leaves its loop instead of keeping the process alive.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class AppExitToSetWaitHandle
		Inherits List(Of System.Threading.EventWaitHandle)
		Private m_bIsApplicationExited As Boolean

		Public ReadOnly Property IsApplicationExited() As Boolean
			Get
				Return m_bIsApplicationExited
			End Get
		End Property

		''' <summary>
		''' Runs once on Application.ApplicationExit. It raises the exit flag first, so any thread
		''' woken by the signals below already sees it. Then it drains the list.
		''' </summary>
		Private Sub OnApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
			m_bIsApplicationExited = True

			Try
				Do While 0 < Count
					Try
						' Each handle is removed before it is signalled. A handle whose Set or
						' Close throws is therefore not retried, and the loop still ends when
						' Count reaches 0.
						Dim oWaitHandle As System.Threading.EventWaitHandle = Me(0)

						Remove(oWaitHandle)
						With oWaitHandle
							Dim bIsValid As Boolean = True

							' A handle closed elsewhere, for example by the receive thread on its
							' way out, is skipped, because calling Set on a closed handle would
							' throw.
							With .SafeWaitHandle
								If .IsClosed OrElse .IsInvalid Then
									bIsValid = False
								End If
							End With


							If bIsValid Then
								.Set()
								.Close()
							End If

						End With
					Catch ex As Exception
					End Try
				Loop
			Catch
			End Try

			' The handler is detached after the first exit notification, so the shared instance
			' does no further work.
			Try
				RemoveHandler Application.ApplicationExit, AddressOf OnApplicationExit
			Catch ex As Exception
			End Try
		End Sub

		Public Sub New()
			m_bIsApplicationExited = False
			Try
				AddHandler Application.ApplicationExit, AddressOf OnApplicationExit
			Catch ex As Exception
			End Try
		End Sub
	End Class

	''' <summary>
	''' Shared by every GNetPlus instance, so one ApplicationExit subscription covers all receive
	''' threads in the AppDomain.
	''' </summary>
	Private Shared m_oAppExitToSetWaitHandle As AppExitToSetWaitHandle = New AppExitToSetWaitHandle()
#End Region

#Region " Open and close "
	''' <summary>
	''' Designer constructor. It runs the ParamArray constructor with no comm objects, so a default
	''' MSComm is added. It then registers with the container so that disposing the container also
	''' disposes this component and closes its port.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Sub New(ByVal container As System.ComponentModel.IContainer)
		MyClass.New()

		'
		' Required for Windows.Forms Class Composition Designer support
		'
		If (Not (container) Is Nothing) Then
			container.Add(Me)
		End If

	End Sub

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' The port is closed first, which also stops the receive thread and discards queued
		' events. Errors are swallowed so that the base Dispose in the Finally block always runs.
		Try
			Me.PortOpen = False
		Catch ex As Exception
		End Try

		Try
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'NOTE: 下列為 Windows.Forms 設計工具所需的程序。
	'可以使用 Windows.Forms 設計工具進行修改。  請不要使用程式碼編輯器進行修改。
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub

#End Region

#Region " Variant "
	''' <summary>
	''' Address used by every Query overload. QueryEx overwrites it with the address byte of each
	''' checksum-valid reply, and SetSlaveAddress reads it back to confirm a change.
	''' </summary>
	Public CurrentAddress As Byte
	''' <summary>
	''' Number of send attempts made by the core QueryEx. With the default of 1 the command is
	''' written once and waited on once.
	''' </summary>
	Public GNetRetry As Integer
	Private m_iGNetErrorCode As GNetErrorConstants
	Private m_bGNetPlusEventCode As Byte
	Private m_iGNetCMDMode As GNetCMDModeConstants
	''' <summary>
	''' Tick count of the last parsed chunk. When the next chunk arrives GNetTimeout or more later,
	''' doDataReceive abandons any half-assembled frame.
	''' </summary>
	Private m_iLastReceivedTicks As Integer
	Public CommMonitorType As CommMonitorTypeConstants
	''' <summary>
	''' Guards SendGNetCMD against re-entry on the same thread. SyncLock does not block its owner,
	''' and DoEvents inside the wait loop can let a UI handler call SendGNetCMD again.
	''' </summary>
	Private m_bIsSendCMD As Boolean
	''' <summary>
	''' Set when the driver reports a framing error. It ends the current QueryEx attempt at once
	''' instead of waiting out the timeout.
	''' </summary>
	Private m_bIsFrameError As Boolean
	''' <summary>
	''' Bytes not consumed as frames, capped at the larger of InBufferSize and 4096. Read, Input and
	''' InBufferCount serve callers from this buffer, not from the driver.
	''' </summary>
	Private m_oRxBuffer As ByteBuffer
	''' <summary>
	''' Frame being assembled by the parser. The SOH or STX start byte is not stored, so index 0 is
	''' the address byte of a GNetPlus frame.
	''' </summary>
	Private m_oGNetBuffer As GNetBuffer
	''' <summary>
	''' Data part of the last accepted reply, without address, function, length and CRC. The
	''' GetReplyValue overloads read from here.
	''' </summary>
	Private m_oGNetPlusReply As ByteBuffer
	''' <summary>
	''' Every valid non-event frame collected during a query, in arrival order, up to 1024 entries.
	''' It is cleared at the start of each core QueryEx call.
	''' </summary>
	Private m_oGNetPlusReplys As List(Of GNetBuffer)
	''' <summary>
	''' Latest binary reply with its received and checksum flags. The parser fills it and the
	''' QueryEx wait loop polls IsReceived.
	''' </summary>
	Private m_tGNetPlus As GNetPackage
	''' <summary>
	''' Latest text reply for SendGNetCMD. IsCheckSum is set by the sender to request verification,
	''' then overwritten by the parser with the verification result.
	''' </summary>
	Private m_tGNet As GNetPackage
	Private components As System.ComponentModel.IContainer
	''' <summary>
	''' Kept in a ReadOnly field so that the same delegate instance is attached to every registered
	''' comm object.
	''' </summary>
	Private ReadOnly m_oOnPortHandler As IMSComm.OnPortEventHandler = New IMSComm.OnPortEventHandler(AddressOf m_oMSComms_OnPort)
	''' <summary>
	''' Selects which framings the parser recognises outside a running command. GNetEvent_None also
	''' copies every incoming byte to the raw buffer.
	''' </summary>
	Public GNetEvent As GNetEventConstants = GNetEventConstants.GNetEvent_Both
	Public GNetTimeout As Integer = 1000
	''' <summary>
	''' When positive, a successful exchange is followed by a wait until the line has been quiet
	''' this long. The wait is capped at GNetTimeout.
	''' </summary>
	Public HalfDuplexTimeout As Integer = 0
	''' <summary>
	''' System ANSI code page, used to turn string commands, passwords, records and register strings
	''' into bytes.
	''' </summary>
	Private m_oEncoding As Encoding = Encoding.Default
	Private m_oLastError As Exception
#End Region

#Region "Ctor"
	''' <summary>
	''' Target of BeginInvoke in PostEvent. Queued events are therefore raised on the thread that
	''' owns this object, not on the receive thread.
	''' </summary>
	Private WithEvents m_oWinMsg As WinMsgMgr

	''' <summary>
	''' Sets protocol defaults, then registers each non-null comm object through AddMSComm, which
	''' keeps only the first object of each concrete type. If none was accepted, a new MSComm is
	''' added, so m_oMSComm is always set after construction.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Sub New(ByVal ParamArray oMSComms As IMSComm())
		CurrentAddress = CByte(0)
		GNetRetry = 1
		MyClass.m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
		m_bGNetPlusEventCode = GNET_EVN
		m_iGNetCMDMode = GNetCMDModeConstants.GNetCMD_None
		m_iLastReceivedTicks = TickCountSpan.TickCount31
		m_oWinMsg = New WinMsgMgr()
		m_iMaxPackageDataSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE
		CommMonitorType = CommMonitorTypeConstants.comMonitorNone
		m_iBusy = 0

		m_oRxBuffer = New ByteBuffer()
		m_oGNetBuffer = New GNetBuffer()
		m_oGNetPlusReply = New ByteBuffer()
		m_oGNetPlusReplys = New List(Of GNetBuffer)()
		m_tGNetPlus = New GNetPackage()
		m_tGNet = New GNetPackage()

		If Not (oMSComms Is Nothing) Then
			For Each oMSComm As IMSComm In oMSComms
				If Not (oMSComm Is Nothing) Then
					Me.AddMSComm(oMSComm)
				End If
			Next
		End If

		If 0 = m_oMSCommList.Count Then
			Me.AddMSComm(New MSComm)
		End If
	End Sub

	''' <summary>
	''' Sets a flag that the QueryEx and SendGNetCMD wait loops poll. Both reset it to False when
	''' they start, so a Cancel issued before a command begins has no effect on that command.
	''' </summary>
	Public Sub Cancel()
		m_bIsCancel = True
	End Sub

	Public ReadOnly Property LastErrorCode() As GNetErrorConstants
		Get
			Return m_iGNetErrorCode
		End Get
	End Property

	<EditorBrowsable(EditorBrowsableState.Never)> _
	Protected Friend Sub SetLastErrorCode(ByVal iGNetErrorCode As GNetErrorConstants)
		m_iGNetErrorCode = iGNetErrorCode
	End Sub

#End Region

#Region " MSComm private "
	''' <summary>
	''' Driver notification. Received data wakes the receive thread when one exists; otherwise it is
	''' parsed here on the notifying thread. A framing error aborts the pending query attempt. Every
	''' other event is forwarded through the post queue so that OnComm fires on the UI thread.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub m_oMSComm_OnComm(ByVal sender As Object) Handles m_oMSComm.OnComm
		Dim oMSComm As IMSComm
		If TypeOf sender Is IMSComm Then
			oMSComm = CType(sender, IMSComm)
		Else
			oMSComm = m_oMSComm
		End If

		Dim iCommEvent As IMSComm.CommEventConstants = m_oMSComm.CommEvent

		Select Case iCommEvent
			Case IMSComm.CommEventConstants.comEvReceive
				If Not m_oReceiveThreadWait Is Nothing Then
					ReceiveThreadWaitSet()
				Else
					OnDataReceive()
				End If
			Case IMSComm.CommEventConstants.comEventFrame
				m_bIsFrameError = True
				PostCommEvent(iCommEvent)
			Case Else
				PostCommEvent(iCommEvent)
		End Select
	End Sub

	''' <summary>
	''' Port events from any registered comm object are queued rather than raised directly, so
	''' OnPort fires on the thread that owns m_oWinMsg.
	''' </summary>
	Private Sub m_oMSComms_OnPort(ByVal sender As Object, ByVal iAction As IMSComm.CommPortEventConstants, ByVal CommPort As String)
		PostEvent(New OnPortEventArgs(iAction, CommPort))
	End Sub

#End Region

#Region " Porperties "

#Region " MSComm member "
	''' <summary>
	''' Allows at most one comm object per concrete type; a second object of an already registered
	''' type is silently ignored. The first object accepted becomes the current comm, and every
	''' accepted object has its OnPort event routed through the post queue.
	''' </summary>
	Public Sub AddMSComm(ByVal oMSComm As IMSComm)
		If Not (oMSComm Is Nothing) Then
			With m_oMSCommList
				If Not .Contains(oMSComm) Then
					Dim iIndex As Integer
					Dim bIsFind As Boolean = False
					Dim oXType As System.Type = oMSComm.GetType()

					For iIndex = 0 To .Count - 1
						bIsFind = oXType.Equals(.Item(iIndex).GetType())

						If bIsFind Then
							Exit For
						End If
					Next

					If Not bIsFind Then
						.Add(oMSComm)
						AddHandler oMSComm.OnPort, m_oOnPortHandler

						If m_oMSComm Is Nothing Then
							m_oMSComm = oMSComm
						End If
					End If
				End If
			End With
		End If
	End Sub

	Public ReadOnly Property MSCommCount As Integer
		Get
			Return m_oMSCommList.Count
		End Get
	End Property

	''' <summary>
	''' Returns Nothing for an index outside the registered list instead of throwing.
	''' </summary>
	Default Public ReadOnly Property MSComm(ByVal Index As Integer) As IMSComm
		Get
			Dim oMSComm As IMSComm = Nothing

			If 0 <= Index AndAlso Index < m_oMSCommList.Count Then
				oMSComm = m_oMSCommList.Item(Index)
			End If

			Return oMSComm
		End Get
	End Property

	''' <summary>
	''' Returns the first registered comm object that is an instance of the given type or one of its
	''' subtypes. It returns Nothing for a null type or a type that does not implement IMSComm.
	''' </summary>
	Default Public ReadOnly Property MSComm(ByVal Index As Type) As IMSComm
		Get
			Dim oMSComm As IMSComm = Nothing

			If Not Index Is Nothing AndAlso GetType(IMSComm).IsAssignableFrom(Index) Then
				For Each oComm As IMSComm In m_oMSCommList
					If Index.IsInstanceOfType(oComm) Then
						oMSComm = oComm
						Exit For
					End If
				Next
			End If

			Return oMSComm
		End Get
	End Property

	Public ReadOnly Property CurrentMSComm() As IMSComm
		Get
			Return m_oMSComm
		End Get
	End Property

	Public Property [Break]() As Boolean Implements IMSComm.Break
		Get
			Return m_oMSComm.Break
		End Get
		Set(ByVal value As Boolean)
			m_oMSComm.Break = value
		End Set
	End Property

	Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
		Get
			Return m_oMSComm.CDHolding
		End Get
	End Property

	Private m_iCommEvent As IMSComm.CommEventConstants = 0

	''' <summary>
	''' Non-zero only while fireOnCommEvent is raising OnComm. A handler reads the event that
	''' triggered it here, and the previous value is restored after the handler returns.
	''' </summary>
	Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
		Get
			Return m_iCommEvent
		End Get
	End Property

	Public Property PortName As String
		Get
			Return Me.CommPort
		End Get
		Set(value As String)
			Me.CommPort = value
		End Set
	End Property

	''' <summary>
	''' Names containing a colon pass through unchanged. Otherwise leading letters are kept,
	''' followed by the first run of digits, and scanning stops at any other character. For example
	''' "COM3 (USB)" becomes "COM3". A name that starts with a digit or has no digits yields
	''' Nothing.
	''' </summary>
	Private Function FilterPortName(ByVal szPortName As String) As String
		If Not (szPortName Is Nothing) Then
			Dim iIndex As Integer = szPortName.IndexOf(":"c)

			If iIndex < 0 Then
				Dim oClassNameBuilder As StringBuilder = New StringBuilder
				Dim oCOMNBuilder As StringBuilder = New StringBuilder
				Dim chChar As Char

				For iIndex = 0 To szPortName.Length - 1
					chChar = szPortName.Chars(iIndex)

					If Char.IsNumber(chChar) Then
						If 0 >= oClassNameBuilder.Length Then
							Exit For
						Else
							oCOMNBuilder.Append(chChar)
						End If
					ElseIf Char.IsLetter(chChar) Then
						oClassNameBuilder.Append(chChar)
					Else
						Exit For
					End If
				Next

				szPortName = Nothing
				If 0 < oClassNameBuilder.Length AndAlso 0 < oCOMNBuilder.Length Then
					With oClassNameBuilder
						.Append(oCOMNBuilder)
						szPortName = .ToString()
					End With
				End If
			End If
		End If

		Return szPortName
	End Function

	Public Property [CommPort]() As String Implements IMSComm.CommPort
		Get
			Dim szPortName As String = Nothing

			If Not (m_oMSComm Is Nothing) Then
				szPortName = m_oMSComm.CommPort
			End If

			Return szPortName
		End Get
		Set(ByVal value As String)
			' If the current comm object does not own the filtered name, it is closed,
			' OnPortOpen(False) is raised, and the thread sleeps 250 ms (MAX_POST_EVENT_COUNT
			' times 5). The first registered comm that claims the name then becomes current. If
			' none claims it, the current comm is kept.
			If Not (m_oMSComm Is Nothing) Then
				Dim iIndex As Integer
				Dim szPortName As String = FilterPortName(value)

				With m_oMSComm
					If Not .IsMyCommPort(szPortName) Then
						If .PortOpen Then
							.PortOpen = False

							Try
								RaiseEvent OnPortOpen(Me, False)
							Catch ex As Exception
							End Try

							Threading.Thread.Sleep(MAX_POST_EVENT_COUNT * 5)
						End If

						For iIndex = 0 To m_oMSCommList.Count - 1
							If m_oMSCommList.Item(iIndex).IsMyCommPort(szPortName) Then
								m_oMSComm = m_oMSCommList.Item(iIndex)
								Exit For
							End If
						Next
					End If
				End With

				With m_oMSComm
					' The raw value is passed on when the selected comm accepts it as written;
					' otherwise the filtered form is used.
					If Not .IsMyCommPort(value) Then
						value = szPortName
					End If
					.CommPort = value
				End With
			End If
		End Set
	End Property

	Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
		Get
			Return m_oMSComm.CTSHolding
		End Get
	End Property
	Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
		Get
			Return m_oMSComm.DSRHolding
		End Get
	End Property

	''' <summary>
	''' Cached so that the PortOpen setter can re-apply it when opening. The same cache-and-reapply
	''' pattern covers RTSEnable, HandShaking, InputLen, InputMode, buffer sizes, Settings and
	''' thresholds, so the values survive a switch to another comm object.
	''' </summary>
	Private m_bIsDTREnable As Boolean
	Public Property [DTREnable]() As Boolean Implements IMSComm.DTREnable
		Get
			Return m_oMSComm.DTREnable
		End Get
		Set(ByVal value As Boolean)
			m_bIsDTREnable = value
			m_oMSComm.DTREnable = value
		End Set
	End Property
	Public Property [EOFEnable]() As Boolean Implements IMSComm.EOFEnable
		Get
			Return m_oMSComm.EOFEnable
		End Get
		Set(ByVal value As Boolean)
			m_oMSComm.EOFEnable = value
		End Set
	End Property

	Private m_iHandShaking As IMSComm.HandshakeConstants = IMSComm.HandshakeConstants.comNone

	Public Property [HandShaking]() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
		Get
			Return m_oMSComm.HandShaking
		End Get
		Set(ByVal value As IMSComm.HandshakeConstants)
			m_iHandShaking = value
			m_oMSComm.HandShaking = value
		End Set
	End Property

#End Region

#Region "Input"

	''' <summary>
	''' The getter first drains the driver into the parser, so the count is what remains after
	''' complete frames were removed. The setter only acts on 0, which clears the driver's input
	''' buffer but not the buffered bytes in m_oRxBuffer.
	''' </summary>
	Public Property [InBufferCount]() As Integer
		Get
			With m_oMSComm
				If .PortOpen AndAlso 0 < .InBufferCount Then
					Me.OnDataReceive()
				End If
			End With

			Return m_oRxBuffer.Size
		End Get
		Set(ByVal iValue As Integer)
			If 0 = iValue Then
				m_oMSComm.InBufferCount = iValue
			End If
		End Set
	End Property
	Private m_iInBufferSize As Integer = 10240
	Public Property [InBufferSize]() As Integer Implements IMSComm.InBufferSize
		Get
			Return m_oMSComm.InBufferSize
		End Get
		Set(ByVal value As Integer)
			m_iInBufferSize = value
			m_oMSComm.InBufferSize = value
		End Set
	End Property
	''' <summary>
	''' Pulls pending driver bytes through the parser, then moves at most iLength bytes into bBuffer
	''' at iOffset. The count is clipped to the space left in the array. It returns 0 when nothing
	''' is buffered.
	''' </summary>
	Public Function Read(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
		Me.m_oLastError = Nothing

		With m_oMSComm
			If .PortOpen AndAlso 0 < .InBufferCount Then
				OnDataReceive()
			End If
		End With

		Dim iReadCount As Integer
		Dim iGetCount As Integer = m_oRxBuffer.Size

		If iGetCount > iLength Then
			iGetCount = iLength
		End If

		If (iGetCount + iOffset) > bBuffer.Length Then
			iGetCount = bBuffer.Length - iOffset
		End If

		If iGetCount > 0 Then
			iReadCount = m_oRxBuffer.Take(bBuffer, iOffset, iGetCount)
		End If

		Return iReadCount
	End Function

	Private m_iInputLen As Integer = 0
	''' <summary>
	''' Returns up to InputLen buffered bytes, or all of them when InputLen is 0. In text mode they
	''' are decoded with Encoding.Default. In binary mode the result is Nothing when no byte is
	''' buffered.
	''' </summary>
	Public ReadOnly Property Input() As Object Implements IMSComm.Input
		Get
			Dim bInput As Byte() = Nothing
			Dim iLength As Integer
			Dim _oInput As Object = Nothing

			With m_oMSComm
				If .PortOpen AndAlso 0 < .InBufferCount Then
					Me.OnDataReceive()
				End If
			End With

			iLength = m_oRxBuffer.Size

			If 0 < iLength Then
				If (0 < m_iInputLen) Then
					If (iLength > m_iInputLen) Then
						iLength = m_iInputLen
					End If
				End If
			End If

			If 0 < iLength Then
				ReDim bInput(iLength - 1)
				Read(bInput, 0, iLength)
			End If

			If Me.InputMode = IMSComm.InputModeConstants.comInputModeText Then
				If bInput Is Nothing Then
					_oInput = ""
				Else
					_oInput = Encoding.Default.GetString(bInput)
				End If
			Else
				_oInput = bInput
			End If

			Return _oInput
		End Get
	End Property
	Public Property [InputLen]() As Integer Implements IMSComm.InputLen
		Get
			Return m_oMSComm.InputLen
		End Get
		Set(ByVal value As Integer)
			m_iInputLen = value
			m_oMSComm.InputLen = value
		End Set
	End Property

	Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
	Public Property [InputMode]() As IMSComm.InputModeConstants Implements IMSComm.InputMode
		Get
			Return m_oMSComm.InputMode
		End Get
		Set(ByVal value As IMSComm.InputModeConstants)
			m_iInputMode = value
			m_oMSComm.InputMode = value
		End Set
	End Property
	Public Property [NullDiscard]() As Boolean Implements IMSComm.NullDiscard
		Get
			Return m_oMSComm.NullDiscard
		End Get
		Set(ByVal value As Boolean)
			m_oMSComm.NullDiscard = value
		End Set
	End Property
#End Region

#Region "Output"
	Public Property [OutBufferCount]() As Integer Implements IMSComm.OutBufferCount
		Get
			Return m_oMSComm.OutBufferCount
		End Get
		Set(ByVal value As Integer)
			m_oMSComm.OutBufferCount = value
		End Set
	End Property
	Private m_iOutBufferSize As Integer = 10240
	Public Property [OutBufferSize]() As Integer Implements IMSComm.OutBufferSize
		Get
			Return m_oMSComm.OutBufferSize
		End Get
		Set(ByVal value As Integer)
			m_iOutBufferSize = value
			m_oMSComm.OutBufferSize = value
		End Set
	End Property
	''' <summary>
	''' Writes a copy of the requested slice, clipped to the array end. It returns the driver's byte
	''' count, or 0 when the port is closed. A driver exception is stored in LastErrorCode and
	''' m_oLastError instead of propagating.
	''' </summary>
	Public Function Write(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
		m_oLastError = Nothing
		Dim iWriteCount As Integer = 0

		If (Not m_oMSComm Is Nothing) AndAlso m_oMSComm.PortOpen AndAlso Not (bBuffer Is Nothing) Then
			If (iLength + iOffset) > bBuffer.Length Then
				iLength = bBuffer.Length - iOffset
			End If

			If iLength > 0 Then
				Dim bOutput As Byte() = New Byte(iLength - 1) {}
				Array.Copy(bBuffer, iOffset, bOutput, 0, iLength)
				Try
					iWriteCount = m_oMSComm.Write(bOutput, 0, iLength)
					If iWriteCount > 0 Then
						If (CommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
							If iWriteCount < iLength Then ReDim Preserve bOutput(iWriteCount - 1)
							RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bOutput)
						End If
					End If
				Catch ex As Exception
					m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
					m_oLastError = ex
				End Try
			End If
		End If

		Return iWriteCount
	End Function

	''' <summary>
	''' Accepts a Byte array, a String (encoded with m_oEncoding) or a single Byte; values of any
	''' other type are ignored. A closed port records IDS_GNET_ERR_PORTCLOSE instead of throwing.
	''' </summary>
	Public WriteOnly Property [Output]() As Object
		Set(ByVal oValue As Object)
			Dim bOutput As Byte() = Nothing
			Dim bIsOutput As Boolean = True
			Me.m_oLastError = Nothing

			If (Not m_oMSComm Is Nothing) AndAlso m_oMSComm.PortOpen Then
				Try
					If TypeOf oValue Is Byte() Then
						bOutput = CType(oValue, Byte())
					ElseIf TypeOf oValue Is String Then
						bOutput = m_oEncoding.GetBytes(CStr(oValue))
					ElseIf TypeOf oValue Is Byte Then
						ReDim bOutput(0)
						bOutput(0) = CByte(oValue)
					Else
						bIsOutput = False
					End If

					If bIsOutput Then
						m_oMSComm.Output = bOutput

						If (CommMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
							RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bOutput)
						End If
					End If
				Catch ex As Exception
					m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
					m_oLastError = ex
				End Try
			Else
				m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
			End If
		End Set
	End Property
#End Region

	Public Property [ParityReplace]() As String Implements IMSComm.ParityReplace
		Get
			Return m_oMSComm.ParityReplace
		End Get
		Set(ByVal value As String)
			m_oMSComm.ParityReplace = value
		End Set
	End Property

	Public Event OnPortOpen As OnPortOpenHandler

	Public Property [PortOpen]() As Boolean Implements IMSComm.PortOpen
		Get
			Dim bValue As Boolean

			If Not m_oMSComm Is Nothing Then
				bValue = m_oMSComm.PortOpen
			End If

			Return bValue
		End Get
		Set(ByVal value As Boolean)
			' Every assignment, True included, first stops the receive thread and drops queued
			' events and buffered bytes. Opening is therefore always a clean close-then-open.
			m_bIsOpenPortError = False
			ReceiveThreadDestroy()
			If Not m_oPostEventList Is Nothing Then
				m_oPostEventList.Clear()
			End If
			If Not m_oRxBuffer Is Nothing Then
				m_oRxBuffer.Clear()
			End If

			If (Not m_oMSComm Is Nothing) Then
				Dim bIsOpened As Boolean

				With m_oMSComm
					bIsOpened = .PortOpen
					.PortOpen = False

					' OnPortOpen(False) is raised only when the port really was open, so closing
					' an already closed port stays silent.
					If bIsOpened Then	''關閉前打開
						Try
							RaiseEvent OnPortOpen(Me, False)
						Catch ex As Exception
						End Try
					End If
					m_oRxBuffer.Clear()

					If value Then
						' The packet size learned by an earlier Polling call is forgotten on
						' reopen, because the device behind the port may have changed.
						m_iMaxPackageDataSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE

						' The cached values are applied before PortOpen = True, because the comm
						' object may have been switched by CommPort since they were set.
						.DTREnable = m_bIsDTREnable
						.RTSEnable = m_bIsRTSEnable
						.HandShaking = m_iHandShaking
						.InputLen = m_iInputLen
						.InputMode = m_iInputMode
						.InBufferSize = m_iInBufferSize
						.OutBufferSize = m_iOutBufferSize
						.Settings = m_szSettings
						.RThreshold = m_iRThreshold
						.SThreshold = m_iSThreshold

						.InBufferCount = 0
						.OutBufferCount = 0
						.PortOpen = True

						' The receive thread is started only after a successful open. A failed
						' open raises no event and is reported only through IsOpenPortError.
						If .PortOpen Then
							ReceiveThreadCreate()

							Try
								RaiseEvent OnPortOpen(Me, True)
							Catch ex As Exception
							End Try
						Else
							m_bIsOpenPortError = True
						End If
					End If
				End With
			End If
		End Set
	End Property

	Private m_bIsOpenPortError As Boolean = False
	Public ReadOnly Property IsOpenPortError As Boolean
		Get
			Return m_bIsOpenPortError
		End Get
	End Property

	Private m_iRThreshold As Integer = 1
	Public Property [RThreshold]() As Integer Implements IMSComm.RThreshold
		Get
			Return m_oMSComm.RThreshold
		End Get
		Set(ByVal value As Integer)
			m_iRThreshold = value
			m_oMSComm.RThreshold = value
		End Set
	End Property

	Private m_bIsRTSEnable As Boolean
	Public Property [RTSEnable]() As Boolean Implements IMSComm.RTSEnable
		Get
			Return m_oMSComm.RTSEnable
		End Get
		Set(ByVal value As Boolean)
			m_bIsRTSEnable = value
			m_oMSComm.RTSEnable = value
		End Set
	End Property

	''' <summary>
	''' Serial settings string in MSComm form: baud rate, parity, data bits, stop bits.
	''' </summary>
	Private m_szSettings As String = "19200,N,8,1"
	Public Property [Settings]() As String Implements IMSComm.Settings
		Get
			Return m_oMSComm.Settings
		End Get
		Set(ByVal value As String)
			m_szSettings = value

			Dim bIsOpened As Boolean
			With m_oMSComm
				bIsOpened = .PortOpen
				.Settings = value

				' Some comm objects close or reopen when their settings change, so OnPortOpen
				' reports any change in the open state caused by the assignment.
				If bIsOpened <> .PortOpen Then
					Try
						RaiseEvent OnPortOpen(Me, .PortOpen)
					Catch ex As Exception
					End Try
				End If

			End With
		End Set
	End Property

	Private m_iSThreshold As Integer = 1
	Public Property [SThreshold]() As Integer Implements IMSComm.SThreshold
		Get
			Return m_oMSComm.SThreshold
		End Get
		Set(ByVal value As Integer)
			m_iSThreshold = value
			m_oMSComm.SThreshold = value
		End Set
	End Property

	Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
		Return m_oMSComm.IsMyCommPort(szPortName)
	End Function

	''' <summary>
	''' Rebuilds the cached port list from every registered comm object, skipping empty names and
	''' recording each port's class string. It also stamps the time, which the EnumCommPort
	''' overloads use to limit refreshes.
	''' </summary>
	Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
		m_oPortInfoList.Clear()
		For Each oIMSComm As IMSComm In m_oMSCommList
			With oIMSComm
				Dim iSize As Integer = .NumberOfCommPorts()
				Dim szPortName As String
				Dim szPortClass As String
				Dim iIndex As Integer

				For iIndex = 0 To iSize - 1
					szPortName = .EnumCommPort(iIndex)

					If Not (szPortName Is Nothing) AndAlso 0 < szPortName.Length Then
						szPortClass = .EnumCommPortEx(szPortName)
						m_oPortInfoList.Add(New PortInfo(szPortName, szPortClass))
					End If
				Next
			End With
		Next
		m_iPortListTickCount = TickCountSpan.TickCount31

		Return m_oPortInfoList.Count
	End Function

	Private m_oPortInfoList As List(Of PortInfo) = New List(Of PortInfo)()
	Private m_iPortListTickCount As Integer
	Public Function EnumCommPort() As PortInfo()
		Dim oRet As PortInfo() = Nothing

		' A refresh happens only when more than 100 ticks have passed since the last enumeration.
		' A call inside that window returns Nothing rather than the cached array.
		If TickCountSpan.GetElapsedTickCount31(m_iPortListTickCount) > 100 Then
			If NumberOfCommPorts() > 0 Then
				oRet = m_oPortInfoList.ToArray()
			End If
		End If

		Return oRet
	End Function

	Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
		Dim szPortName As String = Nothing

		' Only index 0 can trigger a refresh, so callers should iterate upward from 0 to read a
		' consistent snapshot.
		If Index = 0 AndAlso TickCountSpan.GetElapsedTickCount31(m_iPortListTickCount) > 100 Then
			NumberOfCommPorts()
		End If

		If 0 <= Index AndAlso Index < m_oPortInfoList.Count Then
			szPortName = m_oPortInfoList.Item(Index).PortName
		End If
		Return szPortName
	End Function

	Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
		Dim szPortClassName As String = Nothing

		If Index = 0 AndAlso TickCountSpan.GetElapsedTickCount31(m_iPortListTickCount) > 100 Then
			NumberOfCommPorts()
		End If

		If 0 <= Index AndAlso Index < m_oPortInfoList.Count Then
			szPortClassName = m_oPortInfoList.Item(Index).PortClass
		End If

		Return szPortClassName
	End Function

	Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
		Dim szPortClassName As String = Nothing

		' A numeric string is treated as a list index. Any other string is matched
		' case-insensitively against cached port names, without refreshing the cache.
		If IsNumeric(Index) Then
			Dim iIndex As Integer
			If Integer.TryParse(Index, iIndex) Then
				szPortClassName = EnumCommPortEx(iIndex)
			End If
		Else
			With m_oPortInfoList
				Dim iIndex As Integer

				For iIndex = 0 To .Count - 1
					With .Item(iIndex)
						If (String.Compare(.PortName, Index, True) = 0) Then
							szPortClassName = .PortClass
							Exit For
						End If
					End With
				Next
			End With
		End If

		Return szPortClassName
	End Function

#End Region

#Region " GNetPlus public function"
	Private m_oReceiveThread As Threading.Thread = Nothing
	Private m_oReceiveThreadWait As Threading.ManualResetEvent = Nothing
	Private m_bIsCloseReceiveThread As Boolean = False
	Private m_bIsReceiveThreadAlive As Boolean = False
	''' <summary>
	''' Set by the parser when an ACK with no data or a NAK with one byte arrives. Either reply ends
	''' the multiple-reply wait in QueryEx early.
	''' </summary>
	Private m_bIsReplyWithoutData As Boolean = False
	Public Property Timeout() As Integer
		Get
			Return MyClass.GNetTimeout
		End Get
		Set(ByVal value As Integer)
			MyClass.GNetTimeout = value
		End Set
	End Property

	''' <summary>
	''' The parser resets this on every text data byte, so a long reply keeps SendGNetCMD waiting
	''' until its CR arrives.
	''' </summary>
	Private m_oSendGNetCmdTimeout As Timeout = New Timeout

	''' <summary>
	''' Sends STX, the encoded text, an optional two-character hex checksum and CR, then waits for
	''' the parser to finish a text frame. It returns the reply text, or Nothing on timeout, cancel,
	''' a closed port or re-entry. The lock on m_oMSCommList serialises it with QueryEx across
	''' threads.
	''' </summary>
	Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bIsRxChkSum As Boolean = False, Optional ByVal bIsTxChkSum As Boolean = False) As String
		Dim szGNetCMD As String = Nothing
		Dim bCMD As Byte() = Nothing
		Dim iSize As Integer
		Dim bCommands As Byte()
		m_iBusy += 1
		SyncLock Me.m_oMSCommList
			If Not m_bIsSendCMD Then
				m_bIsSendCMD = True
				m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet
				m_bIsCancel = False

				Try
					iSize = 0

					If Not (szCMD Is Nothing) Then
						iSize = szCMD.Length
						bCMD = Me.m_oEncoding.GetBytes(szCMD)
						iSize = bCMD.Length
					End If

					If bIsTxChkSum Then
						' Size is text length plus STX and CR, plus two checksum characters when
						' requested. For example, 3 text bytes with a checksum give a 7-byte
						' command.
						ReDim bCommands(iSize + 3)
					Else
						ReDim bCommands(iSize + 1)
					End If

					If (iSize > 0) Then
						Array.Copy(bCMD, 0, bCommands, 1, iSize)
					End If

					bCommands(0) = GNET_STX

					' The checksum is the byte sum modulo 256, written as two uppercase hex
					' digits. For example "AB" is &H41 + &H42 = &H83, which is sent as "83".
					If bIsTxChkSum AndAlso 0 < iSize Then
						Dim iCheckSum As Integer
						Dim iIndex As Integer

						For iIndex = 0 To UBound(bCMD)
							iCheckSum = (iCheckSum + CInt(bCMD(iIndex))) And GNETPLUS_PACKAGE_MAX_DATA_SIZE
						Next

						bCommands(iSize + 1) = CByte(iCheckSum >> 4)
						bCommands(iSize + 2) = CByte(iCheckSum And &HF)

						For iIndex = iSize + 1 To iSize + 2
							If 9 < bCommands(iIndex) Then
								bCommands(iIndex) += CByte(Asc("A") - 10)
							Else
								bCommands(iIndex) += CByte(Asc("0"))
							End If
						Next
					End If

					bCommands(UBound(bCommands)) = GNET_CR
					bCMD = Nothing
					With Me.m_oSendGNetCmdTimeout
						.Second = Me.GNetTimeout
					End With
					Me.m_tGNet.IsReceived = False
					' Tells the parser whether the reply's last two characters are a checksum to
					' verify and strip.
					Me.m_tGNet.IsCheckSum = bIsRxChkSum

					With Me.m_oMSComm
						If .PortOpen Then
							' The parser recognises an STX reply only while GNetEvent includes
							' GNetEvent_GNet or the GNet command-mode bit is set.
							.Output = bCommands

							Dim iMonitorType As CommMonitorTypeConstants = Me.CommMonitorType
							If 0 <> iMonitorType Then
								Dim bMonitor As Byte() = CType(bCommands.Clone(), Byte())

								If (iMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
									Try
										RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bMonitor)
									Catch ex As Exception
									End Try
								End If

								If (iMonitorType And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
									Try
										RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvOutput, bMonitor)
									Catch ex As Exception
									End Try
								End If

								bMonitor = Nothing
							End If

							Me.m_oSendGNetCmdTimeout.Reset()
							' DoSleepAndEvents keeps the UI responsive and lets queued events fire
							' while polling. Incoming bytes are parsed here even if the receive
							' thread is also running, because OnDataReceive lets only one caller
							' through at a time.
							Do While Not (Me.m_bIsCancel OrElse Me.m_oSendGNetCmdTimeout.IsTimeout)
								Me.DoSleepAndEvents()

								Try
									If Not .PortOpen Then
										Exit Do
									End If
									If 0 < .InBufferCount Then
										Me.OnDataReceive()
									End If
								Catch ex As Exception
								End Try

								If (Me.m_tGNet.IsReceived) Then
									Me.m_tGNet.Package.CopyTo(szGNetCMD)
									Exit Do
								End If
							Loop
						End If
					End With
				Catch ex As Exception
				End Try


				' Only after a reply, HalfDuplexTimeout holds the method until the line is quiet,
				' so the next command does not collide with trailing bytes.
				If (Me.m_tGNet.IsReceived) AndAlso (0 < MyClass.HalfDuplexTimeout) Then
					Me.WaitReceiveEmpty(MyClass.HalfDuplexTimeout)
				End If

				m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask
				m_bIsSendCMD = False
			End If
		End SyncLock
		m_iBusy -= 1


		Return szGNetCMD
	End Function

	''' <summary>
	''' Bitwise reflected CRC-16: each byte is XORed into the low byte, then eight right shifts
	''' apply polynomial &amp;HA001 whenever a 1 bit falls out. An index outside the array returns
	''' the preset &amp;HFFFF instead of throwing. Senders place the high byte first.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Friend Shared Function GNetPlusCRC16(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer, Optional ByVal iCRCPreset As Integer = CRC_PRESET) As Integer
		Dim crc As Integer = iCRCPreset

		Try
			Dim index As Integer
			Dim i As Integer
			For index = iOffset To iOffset + iLength - 1
				crc = crc Xor bBuffer(index)
				i = 0
				Do
					If (crc And &H1) <> 0 Then
						crc = (crc >> 1) Xor CRC_POLYNOM
					Else
						crc >>= 1
					End If
					i += 1
				Loop While i <= 7
			Next
		Catch ex As Exception
			crc = CRC_PRESET
		End Try


		Return (crc And CRC_PRESET)
	End Function

	''' <summary>
	''' The Query overloads send to CurrentAddress. Integer parameters use BitConverter's host byte
	''' order, which is little-endian on the usual Windows platforms, so Int16 &amp;H1234 is sent as
	''' 34 12.
	''' </summary>
	Public Function Query(ByVal bFunction As Byte) As Boolean
		Dim bParameters As Byte() = Nothing
		Return Me.QueryEx(CurrentAddress, bFunction, bParameters)
	End Function

	Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
		Dim bParameters(0) As Byte
		bParameters(0) = Param
		Return Me.QueryEx(CurrentAddress, bFunction, bParameters)
	End Function

	Public Function Query(ByVal bFunction As Byte, ByVal Param As Int16) As Boolean
		Return Me.QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param))
	End Function

	Public Function Query(ByVal bFunction As Byte, ByVal Param As Int32) As Boolean
		Return Me.QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param))
	End Function

	Public Function Query(ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
		Return Me.QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param))
	End Function

	Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
		Return Me.QueryEx(CurrentAddress, bFunction, Me.m_oEncoding.GetBytes(Param))
	End Function

	Public Function Query(ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
		Return Me.QueryEx(CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
	End Function

	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
		Dim bParameters As Byte() = Nothing
		Return QueryEx(bAddress, bFunction, bParameters)
	End Function

	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
		Dim bParameters(0) As Byte
		bParameters(0) = Param
		Return QueryEx(bAddress, bFunction, bParameters)
	End Function

	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int16) As Boolean
		Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param))
	End Function

	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int32) As Boolean
		Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param))
	End Function

	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
		Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param))
	End Function

	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
		Return QueryEx(bAddress, bFunction, Me.m_oEncoding.GetBytes(Param))
	End Function
#End Region

#Region " private Method "
	''' <summary>
	''' Sleeps 1 ms and pumps Windows messages. Event handlers, and any UI code they trigger, can
	''' therefore run in the middle of a blocking query; the mode bit and m_bIsSendCMD reject nested
	''' commands.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub DoSleepAndEvents()
		Try
			System.Threading.Thread.Sleep(1)
			Application.DoEvents()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Waits until no byte has arrived for iTimeout, with iTimeout capped at GNetTimeout. The total
	''' wait is also bounded by GNetTimeout through oAppTimeout. m_iDoDataReceivedCount detects
	''' bytes parsed by the receive thread, which this loop would not see in InBufferCount.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub WaitReceiveEmpty(ByVal iTimeout As Integer)
		Dim oAppTimeout As Timeout = New Timeout()
		Dim oTimeout As Timeout = New Timeout()
		Dim iLastDoDataReceivedCount As Integer = m_iDoDataReceivedCount

		If iTimeout > GNetTimeout Then
			iTimeout = GNetTimeout
		End If

		With oAppTimeout
			.Second = GNetTimeout
			.Reset()
		End With

		oTimeout.Second = iTimeout

		With m_oMSComm
			Do While .PortOpen AndAlso Not oTimeout.IsTimeout

				DoSleepAndEvents()


				If 0 < .InBufferCount Then
					oTimeout.Reset()
					OnDataReceive()
				End If

				If iLastDoDataReceivedCount <> m_iDoDataReceivedCount Then
					iLastDoDataReceivedCount = m_iDoDataReceivedCount
					oTimeout.Reset()
				End If


				If oAppTimeout.IsTimeout Then Exit Do
			Loop
		End With
	End Sub

	''' <summary>
	''' Masks for NAK error codes of 1 to 4 bytes; the last one keeps all 32 bits.
	''' </summary>
	Private ReadOnly Shared ERROR_CODE_MASKS As Integer() = New Integer() {&HFF, &HFFFF, &HFFFFFF, &HFFFFFFFF}
	Private m_iErrorCodeLength As Integer = 0
	''' <summary>
	''' -1 keeps every bit of a NAK code until ErrorCodeLength is assigned.
	''' </summary>
	Private m_iErrorCodeMask As Integer = -1
	Public Property ErrorCodeLength() As Integer
		Get
			Return m_iErrorCodeLength
		End Get
		Set(value As Integer)
			' Lengths 1 to 3 are kept and every other value becomes 4. For example, a length of 2
			' selects &HFFFF, so only the low two bytes of a NAK code survive.
			Select Case value
				Case 1 To 3
					m_iErrorCodeLength = value

				Case Else
					m_iErrorCodeLength = 4	' Default
			End Select

			m_iErrorCodeMask = ERROR_CODE_MASKS((m_iErrorCodeLength - 1) And 3)
		End Set
	End Property

	Private m_oQueryTimeout As Timeout = New Timeout
	''' <summary>
	''' Serialises every command with ToBytes and concatenates them into one buffer. The batch is
	''' then sent with a single write and handled as one query, so replies to all of them collect in
	''' m_oGNetPlusReplys.
	''' </summary>
	Protected Friend Function QueryEx(ByVal iTimeout As Integer, ByVal iReSendCmdTimeout As Integer, ByVal iWaitMultipleReplyTimeout As Integer, ByVal ParamArray oCommandList As GNetPlusCommand()) As Boolean
		Dim bIsReceived As Boolean = False

		If Not oCommandList Is Nothing Then
			Dim oCommands As List(Of Byte) = New List(Of Byte)()

			For Each _oCm As GNetPlusCommand In oCommandList
				oCommands.AddRange(_oCm.ToBytes())
			Next

			Dim bCommands As Byte() = oCommands.ToArray()

			bIsReceived = [QueryEx](bCommands, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
		End If

		Return bIsReceived
	End Function

	Public Function QueryEx(ByVal iTimeout As Integer, ByVal ParamArray oCommandList As GNetPlusCommand()) As Boolean
		Return Me.QueryEx(iTimeout, 0, -1, oCommandList)
	End Function

	Public Function QueryEx(ByVal ParamArray oCommandList As GNetPlusCommand()) As Boolean
		Return Me.QueryEx(Me.GNetTimeout, 0, -1, oCommandList)
	End Function

	''' <summary>
	''' Builds SOH, address, function, length, data, CRC high and CRC low, then hands the frame to
	''' the core QueryEx. Without Params, or with an offset past its end, the frame carries no data.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
		Dim iCheckSum As Integer
		Dim bIsReceived As Boolean = False

		If Params Is Nothing Then
			iLength = 0
			iOffset = 0
		ElseIf iOffset >= Params.Length Then
			iLength = 0
			iOffset = 0
		Else
			If iLength = -1 Then
				iLength = Params.Length
			End If

			If (iLength + iOffset) > Params.Length Then
				iLength = Params.Length - iOffset
			End If
		End If

		' The length byte holds at most 255. Longer data is cut to the low 8 bits of its length,
		' so 300 bytes would send only 44.
		iLength = iLength And GNETPLUS_PACKAGE_MAX_DATA_SIZE
		Dim bQuery As Byte() = New Byte(iLength + 5) {}
		bQuery(0) = GNET_SOH
		bQuery(1) = bAddress
		bQuery(2) = bFunction
		bQuery(3) = CByte(iLength)
		If iLength > 0 Then Array.Copy(Params, iOffset, bQuery, 4, iLength)
		' The CRC covers address, function, length and data but not the SOH byte; the parser
		' checks it the same way.
		iCheckSum = GNetPlusCRC16(bQuery, 1, iLength + 3, CRC_PRESET)

		bQuery(4 + iLength) = CByte(iCheckSum >> 8)
		bQuery(4 + iLength + 1) = CByte(iCheckSum And GNETPLUS_PACKAGE_MAX_DATA_SIZE)

		bIsReceived = Me.QueryEx(bQuery, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)

		If (bIsReceived) AndAlso (0 < bAddress) AndAlso (0 < HalfDuplexTimeout) Then
			m_iBusy += 1
			Try
				Me.WaitReceiveEmpty(HalfDuplexTimeout)
			Catch ex As Exception
			End Try
			m_iBusy -= 1
		End If

		Return bIsReceived
	End Function

	''' <summary>
	''' Core send-and-wait. It runs under the m_oMSCommList lock, resets LastErrorCode, and requires
	''' an open port. The GNetPlus mode bit rejects a nested query with IDS_GNET_ERR_WAITCMDDONE,
	''' for example one started from an event handler during DoEvents. The call returns True only
	''' for a checksum-valid ACK reply.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Friend Function [QueryEx](ByVal bCommands As Byte(), Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
		Dim oReSendCommands As Timeout = New Timeout(iReSendCmdTimeout)

		m_iBusy += 1
		Dim bIsReceived As Boolean = False

		SyncLock Me.m_oMSCommList
			m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
			m_oLastError = Nothing

			If Me.m_oMSComm.PortOpen Then
				Me.m_bIsCancel = False

				If ((Me.m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) = 0) Then
					Me.m_iGNetCMDMode = (Me.m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus)

					Me.m_bIsQuerying = True
					' A negative argument takes WaitMultipleReplyTimeout, whose default of 0
					' disables gathering extra replies.
					If (0 > iWaitMultipleReplyTimeout) Then
						iWaitMultipleReplyTimeout = Me.m_iWaitMultipleReplyTimeout
					End If

					Try
						SyncLock m_oGNetPlusReplys
							Me.m_oGNetPlusReplys.Clear()
						End SyncLock

						Dim iMonitorType As CommMonitorTypeConstants = Me.CommMonitorType

						If 0 >= iTimeout Then
							iTimeout = Me.GNetTimeout
						End If

						If 0 < iReSendCmdTimeout Then
							iReSendCmdTimeout = 0
						End If


						Dim iReSendCmd As Integer
						' Each attempt clears the frame, reply and received flags, restarts the
						' timeout, writes the command once and polls. The parser resets
						' m_oQueryTimeout while reply bytes stream in, so a long reply is not cut
						' off partway.
						For iReSendCmd = 1 To Me.GNetRetry
							Dim bSendCmd As Boolean = True

							Me.m_bIsFrameError = False
							Me.m_bIsReplyWithoutData = False
							Me.m_tGNetPlus.IsReceived = False
							Me.m_oQueryTimeout.Second = iTimeout

							Do While Not ((Me.m_oQueryTimeout.IsTimeout OrElse Me.m_bIsCancel) OrElse Me.m_bIsFrameError)
								If (0 < iReSendCmdTimeout AndAlso oReSendCommands.IsTimeout) Then
									bSendCmd = True
									oReSendCommands.Reset()
								End If

								If bSendCmd Then
									bSendCmd = False
									Try
										Me.m_oMSComm.Output = bCommands
										If 0 <> iMonitorType Then
											Dim bMonitor As Byte() = CType(bCommands.Clone(), Byte())

											If (iMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
												Try
													RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bMonitor)
												Catch ex As Exception
												End Try
											End If

											If (iMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
												Try
													RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvOutput, bMonitor)
												Catch ex As Exception
												End Try
											End If
											bMonitor = Nothing
										End If
									Catch ex As Exception
										m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
										m_oLastError = ex
										' A failed write abandons all remaining attempts instead
										' of retrying.
										Exit For
									End Try
								End If

								DoSleepAndEvents()

								Try
									With m_oMSComm
										' A port closed during the wait, or a Cancel, ends all
										' attempts at once.
										If Not (.PortOpen AndAlso Not Me.m_bIsCancel) Then
											Exit For
										End If

										If (0 < .InBufferCount) Then
											Me.OnDataReceive()
										End If
									End With
								Catch ex As Exception
									m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
									m_oLastError = ex
								End Try

								' A reply ends the retries at once, whatever its function code.
								If (Me.m_tGNetPlus.IsReceived) Then
									Exit For
								End If
							Loop

							If (Me.m_bIsCancel) Then
								Exit For
							Else
								If (iReSendCmd < Me.GNetRetry) Then
									' A pause of 50 ms (MAX_POST_EVENT_COUNT) separates attempts,
									' so late bytes from the previous attempt can still arrive
									' first.
									Threading.Thread.Sleep(MAX_POST_EVENT_COUNT)
								End If
							End If
						Next

						If (Me.m_tGNetPlus.IsReceived) Then
							If (Me.m_tGNetPlus.IsCheckSum) Then
								' The reply's address becomes the new CurrentAddress. This is how
								' SetSlaveAddress learns whether the device took its new address.
								Me.CurrentAddress = Me.m_tGNetPlus.Package.Buffer(0)
								Dim iSize As Integer
								Me.m_oGNetPlusReply.Clear()
								With Me.m_tGNetPlus.Package
									' Stored frames start at the address byte, so the size minus 5
									' (address, function, length, two CRC bytes) is the data
									' length.
									iSize = .GetSize() - 5
									If (0 < iSize) Then
										Me.m_oGNetPlusReply.AllocMem(iSize)
										.GNetCopyTo(Me.m_oGNetPlusReply.Buffer, Me.m_oGNetPlusReply.LBound, iSize)
									End If

									Select Case CInt(.Buffer(GNETPACKAGE_FUNCTION))
										Case GNET_ACK
											bIsReceived = True
										Case GNET_NAK
											Dim iErrorCode As Integer
											' For NAK, the data holds the device error code,
											' trimmed by ErrorCodeLength's mask. Any function code
											' other than ACK or NAK counts as IDS_GNET_ERR_UNKNOWN
											' and returns False.
											Me.m_tGNetPlus.Package.GNetCopyTo(iErrorCode)
											iErrorCode = iErrorCode And m_iErrorCodeMask
											Me.m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
										Case Else
											Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
									End Select
								End With
							Else
								Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
							End If

							' Extra replies are gathered only when a positive wait is given. They
							' are skipped for a lone NAK carrying a one-byte error code.
							Dim bIsMultipleReply As Boolean = (0 < iWaitMultipleReplyTimeout)
							If Not bIsReceived AndAlso (1 >= Me.m_oGNetPlusReplys.Count) AndAlso (1 = Me.m_oGNetPlusReply.GetSize()) Then
								bIsMultipleReply = False
							End If

							If bIsMultipleReply Then
								Dim iLastCount As Integer
								Dim oTimeout As Timeout = New Timeout

								iLastCount = Me.m_oGNetPlusReplys.Count
								oTimeout.[Second] = iWaitMultipleReplyTimeout

								' Each new frame restarts the window. An ACK without data or a NAK
								' with one byte ends the wait early, because the parser treats
								' those as final.
								Do While Not (oTimeout.IsTimeout OrElse Me.m_bIsCancel)
									Me.DoSleepAndEvents()

									Try
										With Me.m_oMSComm
											If .PortOpen Then
												If 0 < .InBufferCount Then
													Me.OnDataReceive()
												End If
											End If
										End With
									Catch ex As Exception
										m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
										m_oLastError = ex
									End Try

									If iLastCount <> Me.m_oGNetPlusReplys.Count Then
										iLastCount = Me.m_oGNetPlusReplys.Count
										oTimeout.Reset()
									ElseIf (Me.m_bIsReplyWithoutData) Then
										Exit Do
									End If
								Loop
							End If
						ElseIf Me.m_bIsCancel Then
							bIsReceived = False
							Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
						Else
							If (Me.m_oMSComm.PortOpen) Then
								Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
							Else
								Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
							End If
						End If
					Catch ex As Exception
						m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
						m_oLastError = ex
					End Try
					' Clearing the mode bit re-enables queries. It runs even after an exception,
					' because the Try above catches everything.
					m_iGNetCMDMode = (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask)
					Me.m_bIsQuerying = False
				Else
					m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
				End If
			Else
				Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
			End If

			If (bIsReceived) AndAlso (0 < Me.CurrentAddress) AndAlso (0 < MyClass.HalfDuplexTimeout) Then
				Me.WaitReceiveEmpty(MyClass.HalfDuplexTimeout)
			End If
		End SyncLock

		m_iBusy -= 1

		Return bIsReceived
	End Function

	''' <summary>
	''' Background reader. It polls InBufferCount, and when idle it waits up to 100 ms on a
	''' ManualResetEvent that driver receive notifications and shutdown set. On exit it closes the
	''' handle and clears the alive flag that ReceiveThreadDestroy spins on.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub ReceiveThreadProc()
		Me.m_bIsReceiveThreadAlive = True
		Dim oReceiveThreadWait As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)

		Me.m_oReceiveThreadWait = oReceiveThreadWait
		' Registered with the shared exit list so that application shutdown wakes the thread even
		' if the component is never disposed.
		m_oAppExitToSetWaitHandle.Add(Me.m_oReceiveThreadWait)
		Dim iLength As Integer

		Do While Not (Me.m_bIsCloseReceiveThread OrElse m_oAppExitToSetWaitHandle.IsApplicationExited)
			Try
				iLength = 0

				SyncLock Me.m_oMSComm
					iLength = Me.m_oMSComm.InBufferCount
				End SyncLock

				If iLength = 0 Then
					Threading.Thread.Sleep(1)

					If (Me.m_bIsCloseReceiveThread) Then Exit Do
					If (m_oAppExitToSetWaitHandle.IsApplicationExited) Then Exit Do

					SyncLock Me.m_oMSComm
						iLength = Me.m_oMSComm.InBufferCount
					End SyncLock

					If iLength = 0 Then
						Dim bIsReceived As Boolean
						SyncLock (oReceiveThreadWait)
							With oReceiveThreadWait
								With .SafeWaitHandle
									' The handle may already be closed by the application-exit
									' handler, so it is checked under the lock before Reset and
									' WaitOne.
									If .IsInvalid OrElse .IsClosed Then
										Exit Do
									End If
								End With

								If (Me.m_bIsCloseReceiveThread) Then Exit Do
								If (m_oAppExitToSetWaitHandle.IsApplicationExited) Then Exit Do

								' Data that arrived before Reset was caught by the InBufferCount
								' check just above. A Set after Reset wakes WaitOne immediately,
								' so no notification is lost.
								.Reset()

								bIsReceived = .WaitOne(MAX_POST_EVENT_COUNT * 2, False)
							End With
						End SyncLock

						SyncLock Me.m_oMSComm
							iLength = Me.m_oMSComm.InBufferCount
						End SyncLock
					End If
				End If

				If iLength > 0 Then
					Me.OnDataReceive()
				End If
			Catch ex As Exception
				Exit Do
			End Try
		Loop

		m_oAppExitToSetWaitHandle.Remove(oReceiveThreadWait)

		With oReceiveThreadWait.SafeWaitHandle
			If Not .IsClosed AndAlso Not .IsInvalid Then
				.Close()
			End If
		End With

		Me.m_oReceiveThreadWait = Nothing
		Me.m_oReceiveThread = Nothing

		Me.m_bIsReceiveThreadAlive = False
	End Sub

	Private Sub ReceiveThreadWaitSet()
		If Not m_oReceiveThreadWait Is Nothing Then
			Try
				With m_oReceiveThreadWait
					If Not .SafeWaitHandle.IsClosed AndAlso Not .SafeWaitHandle.IsInvalid Then
						.Set()
					End If
				End With
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Any previous thread is stopped first, so each component runs at most one reader.
	''' </summary>
	Private Sub ReceiveThreadCreate()
		ReceiveThreadDestroy()

		Me.m_oReceiveThread = New System.Threading.Thread(AddressOf ReceiveThreadProc)
		m_bIsCloseReceiveThread = False
		Me.m_oReceiveThread.Start()
	End Sub

	''' <summary>
	''' Spins, re-signalling the wait handle every 1 ms, until the thread clears its alive flag. The
	''' caller therefore knows the thread has stopped touching the port before it closes or reopens
	''' it.
	''' </summary>
	Private Sub ReceiveThreadDestroy()
		Try
			m_bIsCloseReceiveThread = True
			If Not m_oReceiveThread Is Nothing AndAlso Not m_oReceiveThreadWait Is Nothing Then
				Do While m_bIsReceiveThreadAlive
					m_bIsCloseReceiveThread = True
					ReceiveThreadWaitSet()
					Threading.Thread.Sleep(1)
				Loop
			End If
		Catch ex As Exception
		End Try
		m_oReceiveThread = Nothing
	End Sub

	Private m_iDoDataReceivedCount As Integer = 0
	Private m_bIsOnDataReceived As Boolean = False
	Private m_iReceiveAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None
	Private m_bIsCancel As Boolean
	Private m_bIsQuerying As Boolean

	''' <summary>
	''' Lets one caller parse at a time: the receive thread, a polling query, or a property getter.
	''' A second caller sleeps 1 ms and returns, leaving its bytes to the active pass or the next
	''' poll. The flag is cleared even if parsing throws.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub OnDataReceive()
		Dim bIsOnDataReceived As Boolean = False

		SyncLock Me.m_oMSComm
			If Not Me.m_bIsOnDataReceived Then
				bIsOnDataReceived = True
				Me.m_bIsOnDataReceived = True
			End If
		End SyncLock

		If Not bIsOnDataReceived Then
			Try
				System.Threading.Thread.Sleep(1)
			Catch ex As Exception
			End Try

			Exit Sub
		End If

		Try
			Me.doDataReceive()
		Catch ex As Exception
		End Try

		SyncLock Me.m_oMSComm
			Me.m_bIsOnDataReceived = False
		End SyncLock
	End Sub

	''' <summary>
	''' Byte-level parser. It reads everything the driver holds, then feeds each byte through a
	''' three-state machine: idle, inside an SOH binary frame, or inside an STX text frame. Complete
	''' frames go to the reply slots or the post queue, and other bytes go to m_oRxBuffer.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub doDataReceive()
		Dim iMonitorType As CommMonitorTypeConstants
		Dim iLength As Integer
		Dim iMaxRxBufferSize As Integer
		Dim bInput As Byte() = Nothing

		iLength = 0

		SyncLock Me.m_oMSComm
			With Me.m_oMSComm
				Try
					iLength = .InBufferCount

					If iLength > 0 Then
						ReDim bInput(iLength - 1)
						iLength = .Read(bInput, 0, iLength)
						iMonitorType = Me.CommMonitorType

						' The raw buffer cap is InBufferSize, but never less than 4096 bytes.
						If m_iInBufferSize < 4096 Then
							iMaxRxBufferSize = 4096
						Else
							iMaxRxBufferSize = m_iInBufferSize
						End If
					End If
				Catch ex As Exception
					iLength = 0
				End Try
			End With
		End SyncLock

		Dim bIsAppendRx As Boolean
		Dim bIsRestart As Boolean
		Dim bIsOverflow As Boolean
		Dim oReplayBuffer As ByteBuffer
		Dim bMonitor As Byte()
		Dim bIsGNetPlusEnabled As Boolean
		Dim bData As Byte
		Dim bIsGNetEnabled As Boolean
		Dim iSize As Integer
		Dim iIndex As Integer

		If iLength > 0 Then
			oReplayBuffer = New ByteBuffer()
			bIsOverflow = False

			' Wraps to 0 instead of overflowing. WaitReceiveEmpty only tests it for change, so
			' wrapping is harmless.
			If m_iDoDataReceivedCount < Integer.MaxValue Then
				m_iDoDataReceivedCount += 1
			Else
				m_iDoDataReceivedCount = 0
			End If

			' After a silence of GNetTimeout or longer, any half-built frame is treated as broken
			' before the new bytes are parsed.
			If Not (TickCountSpan.GetElapsedTickCount31(m_iLastReceivedTicks) < GNetTimeout) Then
				bIsRestart = True
			End If

			' Each framing is recognised when GNetEvent enables it or when the matching command
			' mode is active, so query replies are parsed even with events disabled.
			bIsGNetPlusEnabled = False
			If (GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) <> 0 Then
				bIsGNetPlusEnabled = True
			ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) <> 0 Then
				bIsGNetPlusEnabled = True
			End If

			bIsGNetEnabled = False
			If (GNetEvent And GNetEventConstants.GNetEvent_GNet) <> 0 Then
				bIsGNetEnabled = True
			ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) <> 0 Then
				bIsGNetEnabled = True
			End If

			If iLength > 0 Then
				If (iMonitorType And CommMonitorTypeConstants.comMonitorRAW) <> 0 Then
					Try
						ReDim bMonitor(iLength - 1)
						Array.Copy(bInput, bMonitor, iLength)
						PostEvent(New OnMonitorEventArgs(CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvInput, bMonitor))
						bMonitor = Nothing
					Catch ex As Exception
					End Try
				End If
			End If

			Do While iIndex < iLength
				bIsAppendRx = True

				If Not (m_oRxBuffer.Size < iMaxRxBufferSize) Then
					bIsOverflow = True
					bIsAppendRx = False
				End If

				' Recovery for a broken frame: its start byte goes to m_oRxBuffer and its
				' collected bytes are replayed through the idle state. For example, an abandoned
				' SOH frame holding 05 81 raises OnGNetPlusError with 01 05 81 and leaves 01 05 81
				' in the raw buffer, unless one of those bytes starts a new frame.
				If bIsRestart Then
					bIsRestart = False

					If m_iReceiveAction <> OnReceivedConstants.OnReceived_None Then
						Dim bLostDatas As Byte()
						Dim bHeader As Byte = GNET_SOH

						If m_iReceiveAction = OnReceivedConstants.OnReceived_STX Then
							bHeader = GNET_STX
						End If

						If Not bIsOverflow Then
							m_oRxBuffer.Append(bHeader)
						End If

						bLostDatas = Nothing
						m_oGNetBuffer.Take(bLostDatas)

						If Not bLostDatas Is Nothing Then
							oReplayBuffer.Append(bLostDatas)

							Dim iLostSize As Integer = bLostDatas.Length
							If iLostSize > 0 Then
								Dim bError As Byte() = New Byte(iLostSize) {}
								Array.Copy(bLostDatas, 0, bError, 1, iLostSize)
								bError(0) = bHeader
								PostEvent(New OnGNetPlusErrorEventArgs(bError))
							End If
						End If
					End If

					m_iReceiveAction = OnReceivedConstants.OnReceived_None
				End If

				' Replayed bytes are consumed before new input, and iIndex advances only for new
				' input, so the byte order is preserved.
				If oReplayBuffer.Size > 0 Then
					oReplayBuffer.Take(bData)
				Else
					bData = bInput(iIndex)
					iIndex += 1
				End If

				' With all events off, every byte is also copied to the raw buffer, including
				' bytes parsed into a query reply.
				If GNetEvent = GNetEventConstants.GNetEvent_None Then
					If bIsAppendRx Then
						m_oRxBuffer.Append(bData)
						bIsAppendRx = False
					End If
				End If

				Select Case m_iReceiveAction
					Case OnReceivedConstants.OnReceived_None
						Select Case bData
							Case GNET_SOH
								If bIsGNetPlusEnabled Then
									m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
									m_oGNetBuffer.Clear()
								End If
							Case GNET_STX
								If bIsGNetEnabled Then
									m_iReceiveAction = OnReceivedConstants.OnReceived_STX
									m_oGNetBuffer.Clear()
								End If
						End Select

						' Start bytes that open a frame are not copied to the raw buffer;
						' unrecognised ones are.
						If bIsAppendRx Then
							If m_iReceiveAction = OnReceivedConstants.OnReceived_None Then
								m_oRxBuffer.Append(bData)
							End If
						End If

					Case OnReceivedConstants.OnReceived_SOH
						Dim bPackage As Byte() = Nothing

						m_oGNetBuffer.Append(bData)
						iSize = m_oGNetBuffer.Size

						' Once the length byte is present, the frame is complete at length + 5
						' bytes. For example, a length of 2 needs address, function, length, 2
						' data bytes and 2 CRC bytes, which is 7.
						If iSize > 2 Then
							Dim iDataLength As Integer = m_oGNetBuffer.Buffer(2)

							If Not (iSize < iDataLength + 5) Then
								m_oGNetBuffer.CopyTo(bPackage)
								' The received CRC is big-endian, matching the order in which
								' QueryEx sends it.
								Dim iCRC As Integer = (CInt(bPackage(3 + iDataLength)) << 8) + bPackage(iDataLength + 3 + 1)

								If GNetPlusCRC16(bPackage, 0, iSize - 2, CRC_PRESET) = iCRC Then
									' A frame whose function byte equals GNetPlusEventCode is an
									' unsolicited device event. It raises OnGNetPlus with the
									' address and data and is never treated as a reply.
									If bPackage(1) = m_bGNetPlusEventCode Then
										Dim bEventDatas As Byte() = Nothing
										m_oGNetBuffer.GNetCopyTo(bEventDatas)
										PostEvent(New OnGNetPlusEventArgs(bPackage(0), bEventDatas))
										bEventDatas = Nothing
									Else
										Dim bIsHandled As Boolean = False

										With m_tGNetPlus
											With .Package
												.Clear()
												.Append(bPackage, 0, iSize)
											End With
											.IsCheckSum = True
											.IsReceived = True
										End With

										' A reply with no query waiting raises OnReplyWithoutQuery
										' with the data bytes. If no handler sets Handled, the
										' frame is kept with its SOH in the raw buffer, provided
										' there is room.
										If Not m_bIsQuerying Then
											Dim oArgs As OnReplyWithoutQueryArgs
											Dim bReplyDatas As Byte()
											Dim iReplySize As Integer = iSize

											bReplyDatas = Nothing
											If iReplySize > 5 Then
												iReplySize -= 5
												ReDim bReplyDatas(iReplySize - 1)
												Array.Copy(bPackage, 3, bReplyDatas, 0, iReplySize)
											Else
												iReplySize = 0
											End If

											oArgs = New OnReplyWithoutQueryArgs(bPackage(0), bPackage(1), bReplyDatas)
											Try
												RaiseEvent OnReplyWithoutQuery(Me, oArgs)
												bIsHandled = oArgs.Handled
											Catch ex As Exception
											End Try

											If Not bIsHandled Then
												With m_oRxBuffer
													If .Size < iMaxRxBufferSize Then
														.Append(GNET_SOH)
														.Append(bPackage, 0, iSize)
													End If
												End With
											End If

											bReplyDatas = Nothing
										End If

										' An ACK with no data or a NAK with one error byte is
										' treated as a final reply and ends the multiple-reply
										' wait.
										If iDataLength = 0 AndAlso bPackage(1) = GNET_ACK Then
											m_bIsReplyWithoutData = True
										ElseIf iDataLength = 1 AndAlso bPackage(1) = GNET_NAK Then
											m_bIsReplyWithoutData = True
										End If

										' A reply claimed by an OnReplyWithoutQuery handler is not
										' added to the list; the list stops growing at 1024
										' frames.
										If Not bIsHandled Then
											SyncLock m_oGNetPlusReplys
												If m_oGNetPlusReplys.Count < 1024 Then
													m_oGNetPlusReplys.Add(New GNetBuffer(bPackage, 0, iSize))
												End If
											End SyncLock
										End If
									End If
								Else
									' On a CRC mismatch the frame is reported as an error and the
									' restart path runs on the next byte. Its bytes are
									' re-scanned, so a stray SOH in noise cannot hide a real frame
									' that starts inside it.
									bPackage = New Byte(iSize) {}
									m_oGNetBuffer.GNetCopyTo(bPackage, 1)
									bPackage(0) = GNET_SOH
									PostEvent(New OnGNetPlusErrorEventArgs(bPackage))
									bPackage = Nothing
									bIsRestart = True
								End If

								If (iMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) <> 0 Then
									bMonitor = New Byte(iSize) {}
									m_oGNetBuffer.CopyTo(bMonitor, 1)
									bMonitor(0) = GNET_SOH
									PostEvent(New OnMonitorEventArgs(CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvInput, bMonitor))
									bMonitor = Nothing
								End If

								If Not bIsRestart Then
									m_oGNetBuffer.Clear()
									m_iReceiveAction = OnReceivedConstants.OnReceived_None
								End If
							ElseIf m_oGNetBuffer.Buffer(1) <> m_bGNetPlusEventCode Then
								m_oQueryTimeout.Reset()
							End If
						End If

					Case OnReceivedConstants.OnReceived_STX
						iSize = m_oGNetBuffer.Size
						Dim bCheckSum As Byte

						' Inside a text frame, SOH switches to a binary frame without reporting
						' the partial text. A repeated STX reports the partial text through
						' OnGNetError and starts over. CR completes the frame.
						Select Case bData
							Case GNET_SOH
								m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
								m_oGNetBuffer.Clear()

							Case GNET_STX
								Dim bError As Byte() = New Byte(iSize) {}
								m_oGNetBuffer.GNetCopyTo(bError, 1)
								bError(0) = GNET_STX
								PostEvent(New OnGNetErrorEventArgs(bError))
								m_oGNetBuffer.Clear()
								bError = Nothing

							Case GNET_CR
								m_tGNet.Package.Clear()

								If m_tGNet.IsCheckSum Then
									m_tGNet.IsCheckSum = False

									' When a checksum is expected, the last two characters are
									' parsed as hex and compared with the 8-bit sum of the text
									' before them. They are stripped whether or not they match,
									' and IsCheckSum then reports the result.
									If iSize > 2 Then
										Dim szCheckSum As String = "&H" & Chr(m_oGNetBuffer.Buffer(iSize - 2)) & Chr(m_oGNetBuffer.Buffer(iSize - 1))

										If IsNumeric(szCheckSum) Then
											bCheckSum = CByte(szCheckSum)

											If bCheckSum = GNetCheckSum(m_oGNetBuffer.Buffer, 0, iSize - 2) Then
												m_tGNet.IsCheckSum = True
											End If
										End If

										m_tGNet.Package.Append(m_oGNetBuffer.Buffer, 0, iSize - 2)
									End If
								Else
									m_tGNet.Package.Append(m_oGNetBuffer.Buffer, 0, iSize)
								End If

								' Completed text frames are raised as OnGNetEvent unless the GNet
								' command-mode bit is set.
								If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 Then
									Dim szEvent As String = Nothing

									If m_oGNetBuffer.CopyTo(szEvent) <> 0 Then
										PostEvent(New OnGNetEventArgs(szEvent))
									End If
								End If

								If (iMonitorType And CommMonitorTypeConstants.comMonitorGNet) <> 0 Then
									bMonitor = New Byte(iSize + 1) {}
									m_oGNetBuffer.CopyTo(bMonitor, 1)
									bMonitor(0) = GNET_STX
									bMonitor(UBound(bMonitor)) = GNET_CR
									PostEvent(New OnMonitorEventArgs(CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvInput, bMonitor))
									bMonitor = Nothing
								End If

								m_oGNetBuffer.Clear()
								m_tGNet.IsReceived = True
								m_iReceiveAction = OnReceivedConstants.OnReceived_None

							Case Else
								' Each data byte also resets the SendGNetCMD timeout, so a slow
								' text reply is not cut off.
								m_oGNetBuffer.Append(bData)
								m_oSendGNetCmdTimeout.Reset()
						End Select
				End Select
			Loop

			' An overflow is reported once per chunk, however many bytes were dropped.
			If bIsOverflow Then
				PostCommEvent(IMSComm.CommEventConstants.comEventRxOver)
			End If

			' Fires when the raw buffer holds at least RThreshold bytes. PostCommEvent keeps at
			' most one receive event pending.
			If 0 < m_iRThreshold AndAlso Not (m_oRxBuffer.Size < m_iRThreshold) Then
				PostCommEvent(IMSComm.CommEventConstants.comEvReceive)
			End If

			bInput = Nothing
			m_iLastReceivedTicks = TickCountSpan.TickCount31
		End If
	End Sub

	Private WithEvents m_oPostEventTimer As System.Windows.Forms.Timer
	''' <summary>
	''' Queues an event for the UI thread. Only the first item in an empty queue triggers
	''' BeginInvoke, and later items ride on that dispatch, so OnPostEvent must drain the queue.
	''' </summary>
	Private Sub PostEvent(ByVal oEvent As EventArgs)
		Try
			SyncLock Me.m_oPostEventList
				With Me.m_oPostEventList
					.Add(oEvent)
					If Not (1 < .Count) Then
						Me.m_oWinMsg.BeginInvoke(m_oPostEventHandler)
					End If
				End With
			End SyncLock
		Catch ex As Exception
		End Try
	End Sub


	Private m_iDoEventCount As Integer = 0
	Private m_iReceiveEventCount As Integer = 0
	Private m_oPostEventList As List(Of EventArgs) = New List(Of EventArgs)()
	Private ReadOnly m_oPostEventHandler As OnPostEventHandler = New OnPostEventHandler(AddressOf OnPostEvent)

	''' <summary>
	''' Dispatches only the number of events present on entry, one at a time, taking the lock only
	''' to dequeue. A re-entrant call, for example through DoEvents inside a handler, dispatches
	''' nothing. Events left over are resumed by a 1 ms Forms timer, which runs only while the port
	''' is open.
	''' </summary>
	Private Sub OnPostEvent()   ' Windows message event
		Dim iTotalEvent As Integer = 0
		Dim oEvent As EventArgs

		SyncLock m_oPostEventList
			m_iDoEventCount += 1

			If 1 < m_iDoEventCount Then
				' RE-ENTER
			Else
				With m_oPostEventList
					iTotalEvent = .Count
				End With
			End If
		End SyncLock

		Try
			Do While (0 < iTotalEvent)
				iTotalEvent -= 1

				SyncLock m_oPostEventList
					With m_oPostEventList
						oEvent = .Item(0)
						.Remove(oEvent)
					End With
				End SyncLock

				If TypeOf oEvent Is OnCommEventArgs Then
					Dim _oEvent As OnCommEventArgs = CType(oEvent, OnCommEventArgs)
					Dim iEvent As IMSComm.CommEventConstants = _oEvent.CommEvent

					' Lowering the counter allows the next comEvReceive to be queued by
					' PostCommEvent.
					If IMSComm.CommEventConstants.comEvReceive = iEvent Then
						SyncLock m_oPostEventList
							If 0 < m_iReceiveEventCount Then
								m_iReceiveEventCount -= 1
							End If
						End SyncLock
					End If

					Me.fireOnCommEvent(iEvent)
				ElseIf TypeOf oEvent Is OnGNetPlusEventArgs Then
					With CType(oEvent, OnGNetPlusEventArgs)
						RaiseEvent OnGNetPlus(Me, .Address, .Buffer)
					End With
				ElseIf TypeOf oEvent Is OnGNetEventArgs Then
					With CType(oEvent, OnGNetEventArgs)
						RaiseEvent OnGNetEvent(Me, .EventData)
					End With
				ElseIf TypeOf oEvent Is OnMonitorEventArgs Then
					With CType(oEvent, OnMonitorEventArgs)
						RaiseEvent OnMonitor(Me, .Type, .Direction, .Buffer)
					End With
				ElseIf TypeOf oEvent Is OnPortEventArgs Then
					With CType(oEvent, OnPortEventArgs)
						RaiseEvent OnPort(Me, .Action, .CommPort)
					End With
				ElseIf TypeOf oEvent Is OnGNetPlusErrorEventArgs Then
					With CType(oEvent, OnGNetPlusErrorEventArgs)
						RaiseEvent OnGNetPlusError(Me, .Buffer)
					End With
				ElseIf TypeOf oEvent Is OnGNetErrorEventArgs Then
					With CType(oEvent, OnGNetErrorEventArgs)
						RaiseEvent OnGNetError(Me, .Buffer)
					End With
				End If
			Loop
		Catch ex As Exception
		End Try

		SyncLock m_oPostEventList
			m_iDoEventCount -= 1
			With m_oPostEventList
				If 0 < .Count Then
					If m_oPostEventTimer Is Nothing Then
						m_oPostEventTimer = New System.Windows.Forms.Timer()
						m_oPostEventTimer.Interval = 1
					End If

					If Not m_oMSComm Is Nothing Then
						If m_oMSComm.PortOpen Then
							m_oPostEventTimer.Enabled = True
						End If
					End If
				ElseIf 0 < m_iReceiveEventCount Then
					' With the queue empty, no receive event can still be pending, so the counter
					' is forced back to 0 in case it drifted.
					m_iReceiveEventCount = 0
				End If
			End With
		End SyncLock
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub m_oPostEventTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oPostEventTimer.Tick
		m_oPostEventTimer.Enabled = False
		Me.OnPostEvent()
	End Sub

	''' <summary>
	''' Returns the byte sum modulo 256. An iLength of -1, or one that runs past the array, sums to
	''' the end. For example 31 32 33 gives &amp;H96.
	''' </summary>
	Private Function GNetCheckSum(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Byte
		Dim iBufferLength As Integer = bBuffer.Length - iOffset
		Dim iIndex As Integer
		Dim iCheckSum As Integer

		If (iLength = -1) OrElse (iLength > iBufferLength) Then iLength = iBufferLength

		For iIndex = iOffset To iOffset + iLength - 1
			iCheckSum = (iCheckSum + CInt(bBuffer(iIndex))) And GNETPLUS_PACKAGE_MAX_DATA_SIZE
		Next

		Return CType(iCheckSum, Byte)
	End Function
#End Region

#Region " GNetPlus Standard Command Set - basic command "
	''' <summary>
	''' Sends function 0 to the given address. It returns -1 on failure, 0 for a reply without data,
	''' or the first reply bytes read as a little-endian Int32. Reply byte 1 becomes the packet data
	''' size. For example 05 80 gives 32773 and size 128. A one-byte reply keeps the default
	''' size of 128.
	''' </summary>
	Public Function Polling(ByVal bAddress As Byte) As Integer
		Dim iResult As Integer = -1

		If QueryEx(bAddress, CByte(&H0)) Then
			iResult = 0
			Dim bDatas As Byte() = Nothing
			Dim iDefaultSize As Integer = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE

			If (GetReplyValue(bDatas)) Then
				If Not bDatas Is Nothing AndAlso 0 < bDatas.Length Then
					Dim iLen As Integer = bDatas.Length
					If (bDatas.Length < 4) Then ReDim Preserve bDatas(3)
					iResult = BitConverter.ToInt32(bDatas, 0)

					If (1 < iLen) Then
						iDefaultSize = bDatas(1)
					End If
				End If
			End If

			Me.m_iMaxPackageDataSize = iDefaultSize
		End If

		Return iResult
	End Function

	Private m_iMaxPackageDataSize As Integer
	Public Property MaxPackageDataSize As Integer
		Get
			Return m_iMaxPackageDataSize
		End Get
		Set(value As Integer)
			' Clamped to the range 16 to 255; any value of 16 or less becomes 16.
			If value <= GNETPLUS_PACKAGE_MIN_DATA_SIZE Then
				value = GNETPLUS_PACKAGE_MIN_DATA_SIZE
			ElseIf value > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
				value = GNETPLUS_PACKAGE_MAX_DATA_SIZE
			End If
			m_iMaxPackageDataSize = value
		End Set
	End Property

	''' <summary>
	''' Function 1. The reply is decoded with Encoding.Default after dropping one trailing NUL byte.
	''' It returns Nothing on failure or when the reply is empty.
	''' </summary>
	Public Function GetVersion() As String
		Dim szVersion As String = Nothing

		If Query(CByte(&H1)) Then
			Dim bData As Byte() = Nothing
			If GetReplyValue(bData) Then
				Dim iLen As Integer = 0

				If Not bData Is Nothing Then iLen = bData.Length

				If 0 < iLen Then
					If bData(iLen - 1) = 0 Then iLen -= 1
				End If

				If 0 < iLen Then
					szVersion = System.Text.Encoding.Default.GetString(bData, 0, iLen)
				End If
			End If
		End If

		Return szVersion
	End Function

	Public Function GetVersion(ByRef szVersion As String) As Boolean
		szVersion = Me.GetVersion()
		Return Not (szVersion Is Nothing) AndAlso 0 < szVersion.Length
	End Function

	''' <summary>
	''' Function 2 with the new address. Success also requires that the reply came from the new
	''' address, which QueryEx has already copied into CurrentAddress.
	''' </summary>
	Public Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte) As Boolean
		Dim bIsOK As Boolean = False

		If [QueryEx](bCurrentAddress, CByte(&H2), bNewAddress) Then
			If Me.CurrentAddress = bNewAddress Then bIsOK = True
		End If


		Return bIsOK
	End Function

	Public Function SetSlaveAddress(ByVal bNewAddress As Byte) As Boolean
		Return Me.SetSlaveAddress(Me.CurrentAddress, bNewAddress)
	End Function

	''' <summary>
	''' Sends the new address, then the serial number big-endian. BitConverter gives host order, and
	''' the reversal turns &amp;H01020304 into 01 02 03 04 on a little-endian host.
	''' </summary>
	Public Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
		Dim Commands() As Byte = New Byte(4) {}
		Dim bIsOK As Boolean
		Dim bBytes As Byte()

		Commands(0) = bNewAddress

		bBytes = BitConverter.GetBytes(iSlaveSerialNumber)
		Array.Reverse(bBytes)
		Array.Copy(bBytes, 0, Commands, 1, bBytes.Length)

		If [QueryEx](bCurrentAddress, CByte(&H2), Commands) Then
			If Me.CurrentAddress = bNewAddress Then bIsOK = True
		End If


		Return bIsOK
	End Function

	Public Function SetSlaveAddress(ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
		Return SetSlaveAddress(Me.CurrentAddress, bNewAddress, iSlaveSerialNumber)
	End Function

#End Region

#Region " GNetPlus Standard Command Set - RFID advanced command "
	''' <summary>
	''' Login sends function 3 with the password bytes, Logoff sends function 4, and SetPassword
	''' sends function 5. String passwords are encoded with m_oEncoding.
	''' </summary>
	Public Function Login(ByVal bPasswords As Byte()) As Boolean
		Return Query(CByte(&H3), bPasswords)
	End Function

	Public Function Login(ByVal szPassword As String) As Boolean
		Return Login(Me.m_oEncoding.GetBytes(szPassword))
	End Function

	Public Function Logoff() As Boolean
		Return Me.Query(CByte(&H4))
	End Function

	Public Function SetPassword(ByVal bPasswords As Byte()) As Boolean
		Return Query(CByte(&H5), bPasswords)
	End Function

	Public Function SetPassword(ByVal szPassword As String) As Boolean
		Return SetPassword(Me.m_oEncoding.GetBytes(szPassword))
	End Function

#End Region

#Region " User Define GNetPlus command "
#Region " date and time "
	''' <summary>
	''' Reads the hex digits of a BCD byte as decimal, so &amp;H59 becomes 59. A nibble above 9, as
	''' in &amp;H5A, fails the parse and returns -1.
	''' </summary>
	Private Function BCDToValue(ByVal iBCDValue As Integer) As Integer
		Dim iRet As Integer = 0

		If Not Integer.TryParse(iBCDValue.ToString("X"), iRet) Then
			iRet = -1
		End If

		Return iRet
	End Function

	''' <summary>
	''' Reads decimal digits as hex, so 59 becomes &amp;H59, which is 89.
	''' </summary>
	Private Function ValueToBCD(ByVal iValue As Integer) As Integer
		Dim iRet As Integer = 0

		If Not Integer.TryParse(CStr(iValue), Globalization.NumberStyles.HexNumber, Nothing, iRet) Then
			iRet = -1
		End If

		Return iRet
	End Function

	''' <summary>
	''' Byte positions in the 7-byte clock payload, from seconds at 0 to the two-digit year at 6.
	''' </summary>
	Private Const GNETTIME_SECOND As Integer = 0
	Private Const GNETTIME_MINUTE As Integer = 1
	Private Const GNETTIME_HOUR As Integer = 2
	Private Const GNETTIME_DAYOFWEEK As Integer = 3
	Private Const GNETTIME_DAY As Integer = 4
	Private Const GNETTIME_MONTH As Integer = 5
	Private Const GNETTIME_YEAR As Integer = 6
	Public Function SetDateTime(ByVal dtDateAndTime As Date) As Boolean
		Dim bIsDone As Boolean = False
		Dim iYear As Integer = Year(dtDateAndTime)

		' Only years 2000 to 2099 can be sent, because the year travels as two BCD digits. Weekday
		' counts Sunday as 1, so it runs from 1 to 7. A time of 23:59:30 is sent as hours &H23,
		' minutes &H59 and seconds &H30.
		Select Case iYear
			Case 2000 To 2099
				Dim bDateTime As Byte() = New Byte(6) {}
				bDateTime(GNETTIME_YEAR) = CByte(ValueToBCD(iYear - 2000))
				bDateTime(GNETTIME_MONTH) = CByte(ValueToBCD(Month(dtDateAndTime)))
				bDateTime(GNETTIME_DAY) = CByte(ValueToBCD(Day(dtDateAndTime)))
				bDateTime(GNETTIME_DAYOFWEEK) = CByte(ValueToBCD(Weekday(dtDateAndTime, FirstDayOfWeek.Sunday)))
				bDateTime(GNETTIME_HOUR) = CByte(ValueToBCD(Hour(dtDateAndTime)))
				bDateTime(GNETTIME_MINUTE) = CByte(ValueToBCD(Minute(dtDateAndTime)))
				bDateTime(GNETTIME_SECOND) = CByte(ValueToBCD(Second(dtDateAndTime)))

				If Query(CByte(&H7), bDateTime) Then
					bIsDone = True
				End If

			Case Else
				Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
		End Select

		Return bIsDone
	End Function

	''' <summary>
	''' Returns DateTime.MinValue when the clock could not be read.
	''' </summary>
	Public Function GetDateTime() As Date
		Dim dateTime As Date
		GetDateTime(dateTime)
		Return dateTime
	End Function

	Public Function GetDateTime(ByRef dtDateTime As DateTime) As Boolean
		Dim bIsDone As Boolean = False
		Dim _dtDateTime As Date

		_dtDateTime = DateTime.MinValue

		' Function 8. The 7 BCD bytes are decoded in the same positions SetDateTime writes; the
		' weekday byte is ignored.
		If Query(CByte(&H8)) Then
			Dim bDateTime As Byte() = New Byte(6) {}
			If GetReplyValue(bDateTime) Then
				_dtDateTime = New Date(BCDToValue(bDateTime(GNETTIME_YEAR)) + 2000, BCDToValue(bDateTime(GNETTIME_MONTH)), BCDToValue(bDateTime(GNETTIME_DAY)), BCDToValue(bDateTime(GNETTIME_HOUR)), BCDToValue(bDateTime(GNETTIME_MINUTE)), BCDToValue(bDateTime(GNETTIME_SECOND)))
				bIsDone = True
			End If
		End If

		dtDateTime = _dtDateTime

		Return bIsDone
	End Function
#End Region

#Region " get register "
	''' <summary>
	''' Reads iLength bytes from iAddress in chunks of MaxPackageDataSize, capped at 255 and
	''' replaced by 128 when below 1. Each chunk sends function 9 with the address high, address low
	''' and count. For example, 300 bytes at size 128 read 128, 128 and 44 bytes. A null Value is
	''' allocated when iLength is positive.
	''' </summary>
	Public Function GetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef Value As Byte(), ByVal iOffset As Integer) As Boolean
		Dim bIsDone As Boolean = False
		Dim iReadSize As Integer
		Dim bCommands As Byte() = New Byte(2) {}
		Dim iCurrentAddress As Integer
		Dim iIndex As Integer

		If iOffset < 0 Then iOffset = 0

		If (Not Value Is Nothing) Then
			If iLength <= 0 Then
				iLength = Value.Length
			End If

			If (iLength + iOffset) > Value.Length Then
				iLength = Value.Length - iOffset
			End If
		ElseIf iLength > 0 Then
			ReDim Value(iOffset + iLength - 1)
		End If

		If (0 < iLength) Then
			bIsDone = True
			iReadSize = Me.m_iMaxPackageDataSize
			If iReadSize > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then iReadSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE
			If iReadSize < 1 Then iReadSize = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE

			Dim iLastReadSize As Integer

			Dim _MaxAddress As Integer = (iLength - 1)
			Dim _Step As Integer = iReadSize

			For iIndex = 0 To _MaxAddress Step _Step
				iLastReadSize = iLength - iIndex

				If iLastReadSize > iReadSize Then
					iLastReadSize = iReadSize
				End If

				iCurrentAddress = iAddress + iIndex

				' Only the low 16 bits of the running address are sent.
				bCommands(0) = CType((iCurrentAddress >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
				bCommands(1) = CType(iCurrentAddress And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
				bCommands(2) = CType(iLastReadSize And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)

				bIsDone = Me.Query(CByte(&H9), bCommands)

				If bIsDone Then
					bIsDone = Me.GetReplyValue(Value, iLastReadSize, (iOffset + iIndex))
				End If

				If Not bIsDone Then Exit For
			Next

			' After all chunks succeed, the whole result replaces the reply buffer and list.
			' GetReplyValue then returns all iLength bytes, not just the last chunk.
			If bIsDone Then
				With Me.m_oGNetPlusReply
					.Clear()
					.Append(Value)
				End With

				SyncLock m_oGNetPlusReplys
					With m_oGNetPlusReplys
						.Clear()
						.Add(New GNetBuffer(Value))
					End With
				End SyncLock
			End If
		Else
			Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
		End If

		Return bIsDone
	End Function

	Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Byte) As Boolean
		Dim bIsDone As Boolean
		Dim iLen As Integer
		Dim bValues As Byte()

		' Len gives the byte size of the value type: 1, 2, 4 or 8. The register bytes are then
		' read little-endian by BitConverter.
		iLen = Len(Value)
		ReDim bValues(iLen - 1)

		bIsDone = GetRegister(iAddress, iLen, bValues, 0)
		If bIsDone Then Value = bValues(0)

		Return bIsDone
	End Function

	Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Int16) As Boolean
		Dim bIsDone As Boolean
		Dim iLen As Integer
		Dim bValues As Byte()

		iLen = Len(Value)
		ReDim bValues(iLen - 1)

		bIsDone = GetRegister(iAddress, iLen, bValues, 0)

		If bIsDone Then Value = BitConverter.ToInt16(bValues, 0)

		Return bIsDone
	End Function

	Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Int32) As Boolean
		Dim bIsDone As Boolean
		Dim iLen As Integer
		Dim bValues As Byte()

		iLen = Len(Value)
		ReDim bValues(iLen - 1)

		bIsDone = GetRegister(iAddress, iLen, bValues, 0)

		If bIsDone Then Value = BitConverter.ToInt32(bValues, 0)

		Return bIsDone
	End Function

	Public Function GetRegister(ByVal iAddress As Integer, ByRef Value As Int64) As Boolean
		Dim bIsDone As Boolean
		Dim iLen As Integer
		Dim bValues As Byte()

		iLen = Len(Value)
		ReDim bValues(iLen - 1)

		bIsDone = GetRegister(iAddress, iLen, bValues, 0)

		If bIsDone Then Value = BitConverter.ToInt64(bValues, 0)

		Return bIsDone
	End Function

	Public Function GetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef Value As String) As Boolean
		Dim bIsDone As Boolean = False
		Dim bValues As Byte()
		Value = Nothing

		If 0 < iLength Then
			ReDim bValues(iLength - 1)
			bIsDone = GetRegister(iAddress, iLength, bValues, 0)

			If bIsDone Then
				Value = Me.m_oEncoding.GetString(bValues)
			End If
		End If

		Return bIsDone
	End Function
#End Region

#Region " set register "
	''' <summary>
	''' Writes with function &amp;HA, each chunk prefixed by the address high and low bytes. The
	''' chunk size is capped at 253, so the payload never exceeds 255. For example, 300 bytes at
	''' size 128 go out as 128, 128 and 44. A failed chunk stops the loop, and earlier chunks stay
	''' written.
	''' </summary>
	Public Function SetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal Value As Byte(), ByVal iOffset As Integer) As Boolean
		Dim bIsDone As Boolean = False
		Dim bCommands As Byte()
		Dim iWriteSize As Integer
		Dim iCurrentAddress As Integer
		Dim iIndex As Integer

		If iOffset < 0 Then iOffset = 0

		If Not Value Is Nothing Then
			If iLength <= 0 Then
				iLength = Value.Length
			End If

			If (iLength + iOffset) > Value.Length Then
				iLength = Value.Length - iOffset
			End If
		Else
			iLength = 0
		End If

		If 0 < iLength Then
			bIsDone = True

			iWriteSize = Me.m_iMaxPackageDataSize
			If iWriteSize > GNETPLUS_PACKAGE_MAX_DATA_SIZE - 2 Then
				iWriteSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE - 2
			ElseIf iWriteSize < 1 Then
				iWriteSize = GNETPLUS_PACKAGE_DEFALUT_DATA_SIZE
			End If

			Dim iLastWriteSize As Integer
			Dim _MaxAddress As Integer = iLength - 1
			Dim _Step As Integer = iWriteSize
			bCommands = Nothing
			For iIndex = 0 To _MaxAddress Step _Step
				iLastWriteSize = iLength - iIndex

				If iLastWriteSize > iWriteSize Then
					iLastWriteSize = iWriteSize
				End If

				iCurrentAddress = CInt(iAddress + iIndex)

				' The command array is reused when the chunk size is unchanged, and reallocated
				' only for a shorter last chunk.
				If bCommands Is Nothing OrElse bCommands.Length <> 2 + iLastWriteSize Then
					ReDim bCommands(iLastWriteSize + 2 - 1)
				Else
					Array.Clear(bCommands, 0, bCommands.Length)
				End If

				bCommands(0) = CType((iCurrentAddress >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
				bCommands(1) = CType(iCurrentAddress And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
				Array.Copy(Value, iOffset + iIndex, bCommands, 2, iLastWriteSize)

				bIsDone = Query(CByte(&HA), bCommands)

				If Not bIsDone Then Exit For
			Next
		Else
			Me.m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
		End If

		Return bIsDone
	End Function

	Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Byte) As Boolean
		Dim bValues As Byte() = New Byte() {Value}

		Return SetRegister(iAddress, -1, bValues, 0)
	End Function

	Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Int16) As Boolean
		Dim bValues As Byte() = BitConverter.GetBytes(Value)

		Return SetRegister(iAddress, -1, bValues, 0)
	End Function

	Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Int32) As Boolean
		Dim bValues As Byte() = BitConverter.GetBytes(Value)

		Return SetRegister(iAddress, -1, bValues, 0)
	End Function

	Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Int64) As Boolean
		Dim bValues As Byte() = BitConverter.GetBytes(Value)

		Return SetRegister(iAddress, -1, bValues, 0)
	End Function

	''' <summary>
	''' A positive iLength shorter than the encoded string sends only that many bytes.
	''' </summary>
	Public Function SetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal Value As String) As Boolean
		Dim bValues As Byte() = Me.m_oEncoding.GetBytes(Value)

		Return SetRegister(iAddress, iLength, bValues, 0)
	End Function

	Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As String) As Boolean
		Dim bValues As Byte() = Me.m_oEncoding.GetBytes(Value)

		Return SetRegister(iAddress, -1, bValues, 0)
	End Function

#End Region
#End Region

#Region " mobel "
	''' <summary>
	''' Function &amp;HB. The reply is big-endian: it is reversed, zero-padded to 4 bytes and read
	''' as Int32. For example 01 02 gives 258. It returns -1 on failure or for an empty reply.
	''' </summary>
	Public Function GetRecordCount() As Integer
		Dim iCount As Integer = -1
		If Query(CByte(&HB)) Then
			Dim bCount As Byte() = Nothing
			If GetReplyValue(bCount) Then
				If Not bCount Is Nothing AndAlso 0 < bCount.Length Then
					Array.Reverse(bCount, 0, bCount.Length)
					If bCount.Length < 4 Then
						ReDim Preserve bCount(3)
					End If
					iCount = BitConverter.ToInt32(bCount, 0)
				End If
			End If
		End If
		Return iCount
	End Function

	''' <summary>
	''' Record commands: &amp;HC first, &amp;HD next, &amp;HE erase, &amp;HF add and &amp;H10
	''' recover. The overloads with ByRef values copy the reply data only when the command
	''' succeeded.
	''' </summary>
	Public Function GetFirstRecord() As Boolean
		Return Query(CByte(&HC))
	End Function

	Public Function GetFirstRecord(ByRef Value As String) As Boolean
		Dim bIsDone As Boolean = Query(CByte(&HC))

		If (bIsDone) Then Me.GetReplyValue(Value)

		Return bIsDone
	End Function

	Public Function GetFirstRecord(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
		Dim bIsDone As Boolean = Query(CByte(&HC))

		If (bIsDone) Then Me.GetReplyValue(Value, iLength, iOffset)

		Return bIsDone
	End Function

	Public Function GetNextRecord() As Boolean
		Return Query(CByte(&HD))
	End Function

	Public Function GetNextRecord(ByRef Value As String) As Boolean
		Dim bIsDone As Boolean = Query(CByte(&HD))

		If (bIsDone) Then Me.GetReplyValue(Value)

		Return bIsDone
	End Function

	Public Function GetNextRecord(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
		Dim bIsDone As Boolean = Query(CByte(&HD))

		If (bIsDone) Then Me.GetReplyValue(Value, iLength, iOffset)

		Return bIsDone
	End Function

	Public Function EraseRecords() As Boolean
		Return Query(CByte(&HE))
	End Function

	Public Function RecoverRecords() As Boolean
		Return Query(CByte(&H10))
	End Function

	Public Function AddRecord(ByVal Value As String) As Boolean
		Return AddRecord(Me.m_oEncoding.GetBytes(Value))
	End Function

	Public Function AddRecord(ByVal Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
		Return Query(CByte(&HF), Value, iLength, iOffset)
	End Function
#End Region

#Region " Reset "
	''' <summary>
	''' Function &amp;H1E resets the device and &amp;H1F switches it to ISP mode; both just return
	''' the query result.
	''' </summary>
	Public Function Reset() As Boolean
		Return Query(CByte(&H1E))
	End Function

	Public Function GoToISP() As Boolean
		Return Query(CByte(&H1F))
	End Function
#End Region

#Region "Get Reply Value from query "
	''' <summary>
	''' Turns a failed reply copy into IDS_GNET_ERR_LOSTBYTE, but only when no other error is
	''' recorded and the stored package reports a lost byte.
	''' </summary>
	Private Function m_bCheckLostByte(ByVal bResult As Boolean) As Boolean
		If (Not bResult) AndAlso (m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK) Then
			If Me.m_tGNetPlus.Package.IsLostByte Then
				m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
			End If
		End If

		Return bResult
	End Function

	''' <summary>
	''' Re-derives LastErrorCode from a stored frame: IDS_GNET_ERR_LOSTBYTE for an ACK frame with a
	''' lost byte, the device code for a NAK, and unknown for any other function. Reading an entry
	''' therefore replaces any earlier error code.
	''' </summary>
	Private Function m_bCheckLostByte(ByVal oGNetBuffer As GNetBuffer, ByVal bResult As Boolean) As Boolean
		With oGNetBuffer
			Dim iErrorCode As Integer

			m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK

			Select Case CInt(.Buffer(GNETPACKAGE_FUNCTION))
				Case GNET_ACK
					If (.IsLostByte) Then m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE

				Case GNET_NAK
					.GNetCopyTo(iErrorCode)
					iErrorCode = iErrorCode And m_iErrorCodeMask
					m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)

				Case Else
					m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
			End Select
		End With

		Return bResult
	End Function

	''' <summary>
	''' Time to keep collecting extra replies after the first one. The default of 0 returns after a
	''' single reply.
	''' </summary>
	Private m_iWaitMultipleReplyTimeout As Integer = 0
	Public Property WaitMultipleReplyTimeout As Integer
		Get
			Return m_iWaitMultipleReplyTimeout
		End Get
		Set(value As Integer)
			m_iWaitMultipleReplyTimeout = value
		End Set
	End Property

	Public Function GetReplyValuesCount() As Integer
		Return m_oGNetPlusReplys.Count
	End Function

	Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
		Return m_oGNetPlusReplys.Item(iIndex).GetDataSize()
	End Function

	''' <summary>
	''' Returns the live list, which the next query clears and the parser may extend, so copy it
	''' before issuing another command.
	''' </summary>
	Public Function GetReplyValues() As List(Of GNetBuffer)
		Return m_oGNetPlusReplys
	End Function

	Friend Function GetReplyValues(ByVal iIndex As Integer) As GNetBuffer
		Dim oGNetBuffer As GNetBuffer = Nothing

		If Not (m_oGNetPlusReplys Is Nothing) Then
			If (0 <= iIndex AndAlso iIndex < m_oGNetPlusReplys.Count) Then
				oGNetBuffer = m_oGNetPlusReplys.Item(iIndex)
			End If
		End If

		Return oGNetBuffer
	End Function

	''' <summary>
	''' The GetReplyValues overloads index m_oGNetPlusReplys directly, so an index outside the list
	''' throws ArgumentOutOfRangeException. bReplyCode receives the frame's function byte, for
	''' example ACK or NAK.
	''' </summary>
	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
		Dim bChecked As Boolean = False
		bReplyCode = CByte(0)

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
			bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
		Dim bChecked As Boolean = False

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
		Dim bChecked As Boolean = False

		bReplyCode = CByte(0)

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value, iOffset, iLength) <> 0))
			bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
		Dim bChecked As Boolean = False

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value, iOffset, iLength) <> 0))
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Int16) As Boolean
		Dim bChecked As Boolean = False

		bReplyCode = CByte(0)

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
			bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Int16) As Boolean
		Dim bChecked As Boolean = False

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Int32) As Boolean
		Dim bChecked As Boolean = False

		bReplyCode = CByte(0)

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
			bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Int32) As Boolean
		Dim bChecked As Boolean = False

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
		Dim bChecked As Boolean = False

		bReplyCode = CByte(0)

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
			bReplyCode = oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION)
		End If

		Return bChecked
	End Function

	Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
		Dim bChecked As Boolean = False

		Dim oGNetBuffer As GNetBuffer = m_oGNetPlusReplys.Item(iIndex)
		If Not oGNetBuffer Is Nothing Then
			bChecked = m_bCheckLostByte(oGNetBuffer, (oGNetBuffer.GNetCopyTo(Value) <> 0))
		End If

		Return bChecked
	End Function

	''' <summary>
	''' Gives friend code the live reply buffer rather than a copy.
	''' </summary>
	Friend Function GetReplyValue() As ByteBuffer
		Return Me.m_oGNetPlusReply
	End Function

	Public Function GetReplyValue(ByRef Value As Byte) As Boolean
		Return m_bCheckLostByte(Me.m_oGNetPlusReply.CopyTo(Value) <> 0)
	End Function

	Public Function GetReplyValue(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
		Return m_bCheckLostByte(Me.m_oGNetPlusReply.CopyTo(Value, iOffset, iLength) <> 0)
	End Function

	Public Function GetReplyValue(ByRef Value As Int16) As Boolean
		Return m_bCheckLostByte(Me.m_oGNetPlusReply.CopyTo(Value) <> 0)
	End Function

	Public Function GetReplyValue(ByRef Value As Int32) As Boolean
		Return m_bCheckLostByte(Me.m_oGNetPlusReply.CopyTo(Value) <> 0)
	End Function

	Public Function GetReplyValue(ByRef Value As String) As Boolean
		Return m_bCheckLostByte(Me.m_oGNetPlusReply.CopyTo(Value) <> 0)
	End Function

	Public Function GetReplyValueSize() As Integer
		Return Me.m_oGNetPlusReply.GetSize()
	End Function
#End Region

#Region " Others "
	''' <summary>
	''' Counts active query and send operations. GNetBusy is True while any of them is running,
	''' including the half-duplex quiet wait.
	''' </summary>
	Private m_iBusy As Integer
	Public ReadOnly Property GNetBusy() As Boolean
		Get
			Return m_iBusy <> 0
		End Get
	End Property

	Public Property GNetPlusEventCode() As Byte
		Get
			Return m_bGNetPlusEventCode
		End Get
		Set(ByVal bValue As Byte)
			' ACK and NAK cannot be event codes: replies carrying those function codes would then
			' be raised as events and queries would never finish. Such values are ignored.
			Select Case bValue
				Case GNET_ACK, GNET_NAK '不需要設定這兩個訊息

				Case Else
					m_bGNetPlusEventCode = bValue
			End Select
		End Set
	End Property

	Public Property IsMonitor As Boolean
		Get
			Return 0 <> Me.CommMonitorType
		End Get
		Set(value As Boolean)
			' True enables raw, GNetPlus and GNet monitoring together, and False disables them
			' all.
			If value Then
				Me.CommMonitorType = CommMonitorTypeConstants.comMonitorAll
			Else
				Me.CommMonitorType = CommMonitorTypeConstants.comMonitorNone
			End If
		End Set
	End Property

#Region " Post Event to [WinMsg] and call in [WinMsg] "

	''' <summary>
	''' Keeps at most one comEvReceive in the queue. Further receive notifications are dropped until
	''' OnPostEvent dispatches the pending one, which avoids flooding the UI thread.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub PostCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
		Dim bPostEvent As Boolean = True
		If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then
			SyncLock m_oPostEventList
				If Not (0 < m_iReceiveEventCount) Then
					m_iReceiveEventCount += 1
				Else
					bPostEvent = False
				End If
			End SyncLock
		End If

		If bPostEvent Then PostEvent(New OnCommEventArgs(iCommEvent))
	End Sub

	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Sub fireOnCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
		' A receive event reaches OnComm only while the buffered InBufferCount is at least
		' RThreshold at dispatch time. CommEvent shows the event only during the handler call.
		If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then

			If Me.m_iRThreshold > 0 Then
				Dim iInBufferCount As Integer

				Try
					iInBufferCount = Me.InBufferCount
				Catch ex As Exception
					iInBufferCount = 0
				End Try

				If Not (iInBufferCount < Me.m_iRThreshold) Then
					Dim iLastCommEvent As IMSComm.CommEventConstants = m_iCommEvent

					Try
						Me.m_iCommEvent = iCommEvent
						RaiseEvent OnComm(Me)
					Catch ex As Exception
					End Try

					Me.m_iCommEvent = iLastCommEvent
				End If
			End If
		Else
			Dim iLastCommEvent As IMSComm.CommEventConstants = m_iCommEvent

			Try
				Me.m_iCommEvent = iCommEvent
				RaiseEvent OnComm(Me)
			Catch ex As Exception
			End Try

			Me.m_iCommEvent = iLastCommEvent
		End If
	End Sub

#End Region

	''' <summary>
	''' Applies a property object to the first registered comm of its MSCommType. It returns False
	''' when no such comm is registered.
	''' </summary>
	Public Function SetMSCommProperty(ByVal oProperty As IMSCommProperty) As Boolean
		Dim bIsOK As Boolean = False

		If Not (oProperty Is Nothing) Then
			Dim oIMSComm As IMSComm = Me.MSComm(oProperty.MSCommType)

			If Not (oIMSComm Is Nothing) Then
				bIsOK = oProperty.SetProperty(oIMSComm)
			End If
		End If

		Return bIsOK
	End Function

#End Region
End Class
End Namespace
