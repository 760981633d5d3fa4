Namespace com.cyteren
Friend Class TagPresentedRepeatIntervalTS100Series

    Friend Shared Function CheckIsValid(tagPresentedRepeatInterval As Integer) As CheckValidResult
        Dim result As New CheckValidResult()
        If tagPresentedRepeatInterval >= 0 AndAlso tagPresentedRepeatInterval <= 254 Then
            result = CheckValidResult.IsValidObject
        Else
            result.SetInValid("Tag Presented Repeat Interval must be within the range 0 ~ 254.")
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(value As Byte) As Integer
        ' 0xFF lies outside the valid range and reads back as 254, the top of the range.
        If value = &HFF Then
            value = 254
        End If
        Return CInt(value)
    End Function

    Friend Shared Function ValueToByte(tagPresentedRepeatInterval As Integer) As Byte
        ' Keeps the low 8 bits. Any value passing CheckIsValid is 0–254, so a validated value
        ' never writes 0xFF.
        Return CByte(tagPresentedRepeatInterval And &HFF)
    End Function

End Class
End Namespace
