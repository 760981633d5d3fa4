Namespace com.cyteren
    Public Class TriggerHoldDurationCommon

        ''' <summary>
        ''' The duration is divided by 0.2 and rounded to an Integer, the same unit count
        ''' ValueToByteLow and ValueToByteHigh store. It is valid when that count is 0 to
        ''' &amp;HFFFE.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal triggerHoldDuration As Integer) As CheckValidResult
            Dim result As New CheckValidResult

            Dim area As Integer = triggerHoldDuration / 0.2
            If area >= 0 AndAlso area <= &HFFFE Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid("Trigger Hold Duration must be within the range 0 ~ 13106.8.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' A low byte and a high byte both of &amp;HFF read as the default 25. Otherwise the
        ''' two bytes form a little-endian count that is multiplied by 0.2 and rounded, so &amp;HE8,
        ''' &amp;H03 gives 1000 units, which is 200. Any exception leaves 25.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal valueLow As Byte, ByVal valueHigh As Byte) As Integer
            Dim valueByte As Integer = 25
            If valueLow = &HFF AndAlso valueHigh = &HFF Then
                valueByte = 25
            Else
                Try
                    Dim byteLow As Integer = valueLow
                    Dim byteHigh As Integer = valueHigh
                    Dim byteFull As Integer = byteLow + (byteHigh << 8)
                    valueByte = byteFull * 0.2
                Catch ex As Exception

                End Try
            End If

            Return valueByte
        End Function

        ''' <summary>
        ''' 200 becomes 1000 units (&amp;H03E8), so the low byte is &amp;HE8.
        ''' </summary>
        Friend Shared Function ValueToByteLow(ByVal triggerHoldDuration As Integer) As Byte
            Dim area As Integer = triggerHoldDuration / 0.2
            Dim valueByte As Byte = (area And &HFF)
            Return valueByte
        End Function

        ''' <summary>
        ''' Uses the same unit count as ValueToByteLow, shifted right by 8; for 200 this gives
        ''' &amp;H03.
        ''' </summary>
        Friend Shared Function ValueToByteHigh(ByVal triggerHoldDuration As Integer) As Byte
            Dim area As Integer = triggerHoldDuration / 0.2
            Dim valueByte As Byte = (area >> 8) And &HFF

            Return valueByte
        End Function

    End Class
End Namespace
