Namespace com.cyteren
Friend Class TagProtectionTS100Series

    ''' <summary>
    ''' Stored in bits 3–4 of the setting byte; the bit pattern 00 has no name.
    ''' </summary>
    Friend Enum TagProtection As Byte
        Disabled = &H3
        DynamicPassword = &H2
        SpecifiedPassword = &H1
    End Enum

    Friend Shared Function CheckIsValid(tagProtection As Byte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        If [Enum].IsDefined(GetType(TagProtection), tagProtection) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("Tag Protection ({0}) is not defined.", tagProtection))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        Dim result As TagProtection = TagProtection.Disabled
        ' Example: 0x10 gives 2, DynamicPassword. A byte with bits 3–4 clear is undefined and
        ' reads as Disabled.
        eepromByte = (eepromByte >> 3) And &H3
        If [Enum].IsDefined(GetType(TagProtection), eepromByte) Then
            result = CType(eepromByte, TagProtection)
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(TagProtection As Byte, originalByteValue As Byte) As Byte
        ' Clears bits 3–4, keeps the other six bits, then places the setting there. For example,
        ' Disabled (3) with original 0x05 gives 0x05 Or 0x18 = 0x1D.
        originalByteValue = originalByteValue And &HE7
        Dim value As Byte = CByte(TagProtection << 3)
        originalByteValue = originalByteValue Or value
        Return originalByteValue
    End Function

End Class
End Namespace
