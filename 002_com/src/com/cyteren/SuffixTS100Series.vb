Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class SuffixTS100Series
    ''' <summary>
    ''' Storage always holds exactly 16 bytes for the suffix.
    ''' </summary>
    Friend Const ByteLength As Integer = 16

    Friend Shared Function CheckIsValid(Suffix As Byte()) As CheckValidResult
        Dim checkResult As New CheckValidResult()
        checkResult.SetValid()

        If Suffix Is Nothing Then
            checkResult.SetInValid("Suffix can not be null.")
        ElseIf Suffix.Length > ByteLength Then
            checkResult.SetInValid(String.Format("Suffix length can not exceed {0} bytes.", ByteLength))
        End If
        Return checkResult
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte()) As Byte()
        ' The first 0xFF marks the end of the stored suffix and is turned into 0 for the caller;
        ' later bytes are returned as stored.
        Dim sfx As Byte() = eepromByte.SubArray(0, ByteLength)
        Dim index As Integer = Array.IndexOf(sfx, CByte(&HFF))
        If index >= 0 Then
            sfx(index) = 0
        End If
        Dim result As Byte() = sfx
        Return result
    End Function

    Friend Shared Function ValueToByte(Suffix As Byte()) As Byte()
        ' Longer input is cut to 16 bytes and shorter input is padded with zeros. Suffix must not
        ' be Nothing here, because its Length is read first.
        Dim output As Byte() = New Byte(ByteLength - 1) {}
        If Suffix.Length >= ByteLength Then
            Array.Copy(Suffix, output, ByteLength)
        Else
            Array.Copy(Suffix, output, Suffix.Length)
        End If
        'Find the terminate byte 0 and replace it with &HFF
        Dim index As Integer = Array.IndexOf(output, CByte(&H0))
        ' Example: {0x0D, 0x0A} becomes 0D 0A FF followed by thirteen 0x00 bytes, which
        ' ByteToValue reads back as 0D 0A 00 and so on. A full 16-byte suffix with no 0 gets no
        ' terminator.
        If index >= 0 Then
            output(index) = &HFF
        End If
        Return output
    End Function

End Class
End Namespace
