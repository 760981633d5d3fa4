Namespace com.cyteren
Partial Friend Class GNetPlus
	Private m_oMSCommList As List(Of IMSComm) = New List(Of IMSComm)()
	''' <summary>
	''' Current comm object. Its OnComm event drives parsing, and CommPort may switch it to another
	''' registered comm.
	''' </summary>
	Private WithEvents m_oMSComm As IMSComm
End Class
End Namespace
