Imports com.cyteren.Extensions

Namespace com.cyteren
    Friend Class DeactivateEpcPrefixTS100Series
        ''' <summary>
        ''' Exact size of the prefix, both in storage and in the value callers pass.
        ''' </summary>
        Friend Const ByteLength As Integer = 2

        ''' <summary>
        ''' A prefix must be exactly two bytes; Nothing, shorter arrays and longer arrays are
        ''' invalid.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal prefix As Byte()) As CheckValidResult
            Dim result As New CheckValidResult

            result.SetValid()

            If prefix Is Nothing Then
                result.SetInValid("Deactivate EPC prefix can not be null.")
            ElseIf prefix.Length <> ByteLength Then
                result.SetInValid(String.Format("Deactivate EPC prefix length must be {0} bytes.", ByteLength))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Takes the first ByteLength bytes of the stored data. ValueToByte does the same on write,
        ''' so a checked two-byte prefix is stored as it is.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte()) As Byte()
            Return eepromByte.SubArray(0, ByteLength)
        End Function

        Friend Shared Function ValueToByte(ByVal prefix As Byte()) As Byte()
            Return prefix.SubArray(0, ByteLength)
        End Function
    End Class
End Namespace
