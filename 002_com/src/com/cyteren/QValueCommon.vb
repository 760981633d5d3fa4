Namespace com.cyteren
Friend Class QValueCommon

    Friend Shared Function CheckIsValid(rfPower As Integer) As CheckValidResult
        Dim result As New CheckValidResult()
        If rfPower >= 0 AndAlso rfPower <= 15 Then
            result = CheckValidResult.IsValidObject
        Else
            result.SetInValid("Q must be within the range 0 ~ 15.")
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Integer
        ' Any stored value above the valid 0–15 range reads back as 4 instead of failing.
        If eepromByte > 15 Then
            eepromByte = 4
        End If
        Dim q As Byte = eepromByte
        Return CInt(q)
    End Function

    Friend Shared Function ValueToByte(qValue As Integer) As Byte
        ' Keeps only the low 8 bits, so a value that passed CheckIsValid is written unchanged.
        Return CByte(qValue And &HFF)
    End Function

End Class
End Namespace
