Namespace com.cyteren
    Friend Class TagEventIntervalSLR810Series

        ''' <summary>
        ''' Accepts 0 to 254 inclusive; 255 is kept out because ByteToValue reads &amp;HFF as an
        ''' unset byte.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal tagEventInterval As Integer) As CheckValidResult
            Dim result As New CheckValidResult

            If Not tagEventInterval < 0 AndAlso Not tagEventInterval > &HFE Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid("Tag Event Interval must be within the range 0 ~ 254.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF reads as 0, and every other byte is its own value, so 0 to 254 round-trip
        ''' exactly through ValueToByte.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Integer
            If value = &HFF Then
                value = 0
            End If

            Return value
        End Function

        ''' <summary>
        ''' Only the low 8 bits are kept; a value that passed CheckIsValid already fits.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal tagEventInterval As Integer) As Byte
            Return CByte(tagEventInterval And &HFF)
        End Function

    End Class
End Namespace
