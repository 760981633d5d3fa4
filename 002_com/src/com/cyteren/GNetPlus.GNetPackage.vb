Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' Reply slot filled by the parser and polled by the waiting sender.
	''' </summary>
	Private Class GNetPackage
		Public IsReceived As Boolean
		Public IsCheckSum As Boolean
		Public Package As GNetBuffer

		Public Sub New()
			Package = New GNetBuffer()
		End Sub
	End Class
End Class
End Namespace
