Namespace com.cyteren
    Friend Class TagPresentedRepeatIntervalTS800

        ''' <summary>
        ''' Accepts 0 to 254 inclusive; 255 is left out because ByteToValue treats &amp;HFF as an
        ''' unset byte.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal tagPresentedRepeatInterval As Integer) As CheckValidResult
            Dim result As New CheckValidResult

            If Not tagPresentedRepeatInterval < 0 AndAlso Not tagPresentedRepeatInterval > &HFE Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid("Tag Presented Repeat Interval must be within the range 0 ~ 254.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF reads as 0, and every other byte is returned as stored, so 0 to 254 round-trip
        ''' exactly.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Integer
            If value = &HFF Then
                value = 0
            End If

            Return value
        End Function

        ''' <summary>
        ''' Only the low 8 bits are kept; a checked value fits without loss.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal tagPresentedRepeatInterval As Integer) As Byte
            Return CByte(tagPresentedRepeatInterval And &HFF)
        End Function
    End Class
End Namespace
