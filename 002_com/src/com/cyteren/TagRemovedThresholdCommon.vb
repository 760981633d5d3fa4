Namespace com.cyteren
Friend Class TagRemovedThresholdCommon

    Friend Shared Function CheckIsValid(tagRemovedThreshold As Integer) As CheckValidResult
        Dim result As New CheckValidResult()
        If tagRemovedThreshold >= 0 AndAlso tagRemovedThreshold <= 254 Then
            result = CheckValidResult.IsValidObject
        Else
            result.SetInValid("Tag Removed Threshold must be within the range 0 ~ 254.")
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(value As Byte) As Integer
        ' 0xFF reads back as 5 rather than as 255, which CheckIsValid would reject.
        If value = &HFF Then
            value = 5
        End If
        Return CInt(value)
    End Function

    Friend Shared Function ValueToByte(tagRemovedThreshold As Integer) As Byte
        ' Keeps the low 8 bits, so validated values from 0 to 254 are written unchanged.
        Return CByte(tagRemovedThreshold And &HFF)
    End Function

End Class
End Namespace
