Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' Queue item for a driver event. OnPostEvent re-raises it as OnComm and applies the RThreshold
	''' check to receive events.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnCommEventArgs
		Inherits EventArgs
		Public ReadOnly CommEvent As IMSComm.CommEventConstants
		Public Sub New(ByVal iCommEvent As IMSComm.CommEventConstants)
			CommEvent = iCommEvent
		End Sub
	End Class

	''' <summary>
	''' Queue item carrying an OnPort notification from any registered comm.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnPortEventArgs
		Inherits EventArgs
		Public ReadOnly Action As IMSComm.CommPortEventConstants
		Public ReadOnly CommPort As String

		Public Sub New(ByVal iAction As IMSComm.CommPortEventConstants, ByVal szCommPort As String)
			Action = iAction
			CommPort = szCommPort
		End Sub
	End Class

	''' <summary>
	''' Device event frame: the address plus the data bytes only.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnGNetPlusEventArgs
		Inherits EventArgs
		Public ReadOnly Address As Integer
		Public ReadOnly Buffer As Byte()

		Public Sub New(ByVal iAddress As Integer, ByVal bBuffer As Byte())
			Me.Address = iAddress
			Me.Buffer = bBuffer
		End Sub
	End Class

	''' <summary>
	''' Completed text frame, raised as OnGNetEvent.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnGNetEventArgs
		Inherits EventArgs
		Public ReadOnly EventData As String

		Public Sub New(ByVal szEvent As String)
			EventData = szEvent
		End Sub
	End Class

	''' <summary>
	''' Copy of traffic for OnMonitor. Buffers for framed types include their start and end bytes.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnMonitorEventArgs
		Inherits EventArgs
		Public ReadOnly Type As CommMonitorTypeConstants
		Public ReadOnly Direction As CommMonitorEventConstants
		Public ReadOnly Buffer As Byte()

		Public Sub New(ByVal iType As CommMonitorTypeConstants, ByVal iDirection As CommMonitorEventConstants, ByVal bBuffer As Byte())
			Me.Type = iType
			Me.Direction = iDirection
			Me.Buffer = bBuffer
		End Sub
	End Class

	''' <summary>
	''' Broken binary frame, including its SOH.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnGNetPlusErrorEventArgs
		Inherits EventArgs
		Public ReadOnly Buffer As Byte()

		Public Sub New(ByVal bBuffer As Byte())
			Me.Buffer = bBuffer
		End Sub
	End Class

	''' <summary>
	''' Broken text frame, including its STX.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> _
	Private Class OnGNetErrorEventArgs
		Inherits EventArgs
		Public ReadOnly Buffer As Byte()

		Public Sub New(ByVal bBuffer As Byte())
			Me.Buffer = bBuffer
		End Sub
	End Class
End Class
End Namespace
