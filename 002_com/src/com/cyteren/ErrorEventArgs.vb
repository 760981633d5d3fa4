Namespace com.cyteren
    Public Class ErrorEventArgs
        Inherits EventArgs

        Public ReadOnly Property ErrorCode() As Parameters.ErrorCode
        Public ReadOnly Property Message() As String

        ''' <summary>
        ''' When the caller omits message, Message is an empty string, not Nothing.
        ''' </summary>
        Friend Sub New(errorCode As Parameters.ErrorCode, Optional message As String = "")
            Me.ErrorCode = errorCode
            Me.Message = message
        End Sub
    End Class
End Namespace
