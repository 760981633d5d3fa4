Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class TagProtectionAccessPasswordTS100Series
    Inherits AgentBase

    ''' <summary>
    ''' The password is always exactly four bytes.
    ''' </summary>
    Friend Const ByteLength As Integer = 4
#Region "Initiation"

    Friend Sub New(um800l As UM800L)
        MyBase.New(um800l)
    End Sub

    ''' <summary>
    ''' This agent holds no cached data, so there is nothing to clear.
    ''' </summary>
    Friend Overrides Sub ClearMemory()

    End Sub

#End Region

    Friend Shared Function CheckIsValid(password As Byte()) As CheckValidResult
        Dim checkResult As New CheckValidResult()
        checkResult.SetValid()
        ' Nothing and any length other than four are both rejected, so after a passing check
        ' ValueToByte receives exactly four bytes.
        If password Is Nothing Then
            checkResult.SetInValid("Tag Protection Access Password can not be null.")
        ElseIf password.Length <> ByteLength Then
            checkResult.SetInValid(String.Format("Tag Protection Access Password must be {0} bytes.", ByteLength))
        End If
        Return checkResult
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte()) As Byte()
        If eepromByte Is Nothing Then
            ' A missing buffer reads as four zero bytes rather than as Nothing.
            Return New Byte(ByteLength - 1) {}
        Else
            ' Only the first four bytes are used; any trailing bytes are ignored.
            Return eepromByte.SubArray(0, ByteLength)
        End If
    End Function

    Friend Shared Function ValueToByte(password As Byte()) As Byte()
        If password Is Nothing Then
            ' Nothing is written as four zero bytes.
            Return New Byte(ByteLength - 1) {}
        Else
            Return password.SubArray(0, ByteLength)
        End If
    End Function

End Class
End Namespace
