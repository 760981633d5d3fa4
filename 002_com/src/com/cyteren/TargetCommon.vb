Namespace com.cyteren
Friend Class TargetCommon

    ''' <summary>
    ''' Two naming sets share the values 0, 1 and 2 (A with deSL, B with SL, A_B with SL_deSL). Only
    ''' 0–2 are defined, and either name writes the same bits.
    ''' </summary>
    Friend Enum Target As Byte
        A = &H0
        B = &H1
        A_B = &H2
        deSL = &H0
        SL = &H1
        SL_deSL = &H2
    End Enum

    Friend Shared Function CheckIsValid(target As Byte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        If [Enum].IsDefined(GetType(Target), target) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("Target ({0}) is not defined.", target))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        Dim result As Target = Target.A
        ' The target sits in bits 3–4, and the pattern 3 is undefined and reads as A. For example,
        ' 0x08 gives 1, B.
        eepromByte = (eepromByte >> 3) And &H3
        If [Enum].IsDefined(GetType(Target), eepromByte) Then
            result = CType(eepromByte, Target)
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(target As Byte, originalByteValue As Byte) As Byte
        Dim targetInt As Integer = CInt(target)
        originalByteValue = originalByteValue And &HE7
        ' Masking with 0x18 keeps an oversized target from touching other bits. For example,
        ' target 2 with original 0xFF gives 0xE7 Or 0x10 = 0xF7.
        originalByteValue = originalByteValue Or ((targetInt << 3) And &H18)
        Return originalByteValue
    End Function

End Class
End Namespace
