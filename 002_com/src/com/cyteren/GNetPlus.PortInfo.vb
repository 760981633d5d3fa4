' Pairs a port name with a port class; both fields are fixed once the constructor sets them.
Namespace com.cyteren
Partial Friend Class GNetPlus
	<System.Diagnostics.DebuggerNonUserCode()> _
	Friend Class PortInfo
		Public ReadOnly PortName As String
		Public ReadOnly PortClass As String

		''' <summary>
		''' Arguments are stored as given, without null or empty checks.
		''' </summary>
		Public Sub New(ByVal szPortName As String, ByVal szPortClass As String)
			Me.PortName = szPortName
			Me.PortClass = szPortClass
		End Sub
	End Class
End Class
End Namespace
