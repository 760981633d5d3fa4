Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class TransformEpcPrefixTS100Series

    ''' <summary>
    ''' The prefix is always exactly two bytes, both as input and as stored.
    ''' </summary>
    Friend Const ByteLength As Integer = 2

    Friend Shared Function CheckIsValid(prefix As Byte()) As CheckValidResult
        Dim result As New CheckValidResult()
        result.SetValid()
        If prefix Is Nothing Then
            result.SetInvalid("Transform EPC prefix can not be null.")
        ElseIf prefix.Length <> ByteLength Then
            result.SetInvalid(String.Format("Transform EPC prefix length must be {0} bytes.", ByteLength))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte()) As Byte()
        ' Returns only the first two stored bytes and ignores any that follow.
        Return eepromByte.SubArray(0, ByteLength)
    End Function

    Friend Shared Function ValueToByte(prefix As Byte()) As Byte()
        ' Once CheckIsValid has passed, the array has exactly two bytes, so this copies all of it.
        Return prefix.SubArray(0, ByteLength)
    End Function

End Class
End Namespace
