Imports com.cyteren.Extensions

Namespace com.cyteren
    Friend Class PrefixTS100Series
        ''' <summary>
        ''' Storage size of the prefix; a shorter prefix ends with an &amp;HFF marker.
        ''' </summary>
        Friend Const ByteLength As Integer = 16

        ''' <summary>
        ''' Nothing is invalid, and at most 16 bytes are allowed; an empty array is accepted.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal prefix As Byte()) As CheckValidResult
            Dim result As New CheckValidResult

            result.SetValid()

            If prefix Is Nothing Then
                result.SetInValid("Prefix can not be null.")
            ElseIf prefix.Length > ByteLength Then
                result.SetInValid(String.Format("Prefix length can not exceed {0} bytes.", ByteLength))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Takes the first 16 stored bytes and turns only the first &amp;HFF into &amp;H00; bytes
        ''' after it are returned as stored.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte()) As Byte()
            Dim prefix As Byte() = eepromByte.SubArray(0, ByteLength)
            Dim byteEndIdx As Integer = Array.IndexOf(prefix, CByte(&HFF))

            ' prefix value is fixed to 16 bytes.
            ' if it contains &HFF then that byte marks the end of the prefix.
            ' change that byte into a null character.
            If Not byteEndIdx < 0 Then
                prefix(byteEndIdx) = &H0
            End If

            Return prefix
        End Function

        ''' <summary>
        ''' Copies up to 16 bytes into a zero-filled buffer, then turns the first &amp;H00 into the
        ''' &amp;HFF end marker; for example {&amp;H31, &amp;H32} is stored as &amp;H31 &amp;H32
        ''' &amp;HFF followed by thirteen &amp;H00. A full 16-byte prefix with no zero gets no
        ''' marker.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal prefix As Byte()) As Byte()
            Dim eepromByte As Byte() = New Byte(ByteLength - 1) {}

            If Not prefix.Length < ByteLength Then
                Array.Copy(prefix, eepromByte, ByteLength)
            Else
                ' not all values are assigned in prefix. So copy remaining bytes and fill up with nulls.
                Array.Copy(prefix, eepromByte, prefix.Length)
            End If

            Dim nullIdx As Integer = Array.IndexOf(eepromByte, CByte(&H0))

            If Not nullIdx < 0 Then
                eepromByte(nullIdx) = &HFF
            End If

            Return eepromByte
        End Function

    End Class

End Namespace
