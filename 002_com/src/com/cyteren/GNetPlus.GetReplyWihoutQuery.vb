Namespace com.cyteren
Partial Friend Class GNetPlus
	''' <summary>
	''' Sent when a reply arrives with no query waiting. ReplyDatas holds only the data bytes, or
	''' Nothing when the frame carries none.
	''' </summary>
	Friend Class OnReplyWithoutQueryArgs
		Inherits EventArgs
		''' <summary>
		''' Set True to keep the frame out of the raw buffer and the reply list.
		''' </summary>
		Public Handled As Boolean = False
		Public ReadOnly Address As Integer
		Public ReadOnly ReplyCode As Integer
		Public ReadOnly ReplyDatas() As Byte

		Public Sub New(ByVal iAddress As Integer, ByVal iReplyCode As Integer, ByVal bReplyDatas As Byte())
			Me.Address = iAddress
			Me.ReplyCode = iReplyCode
			Me.ReplyDatas = bReplyDatas
		End Sub

		Public ReadOnly Property ReplyDataLength As Integer
			Get
				Dim iLength As Integer = 0

				If ReplyDatas IsNot Nothing Then
					iLength = ReplyDatas.Length
				End If

				Return iLength
			End Get
		End Property
	End Class
End Class
End Namespace
