Namespace com.cyteren
    Friend Class WiegandStartBitCommon

        Friend Shared Function CheckIsValid(ByVal startBit As Integer) As CheckValidResult
            Dim result As New CheckValidResult

            ' Any value from 0 to 254 is valid; the stored byte &HFF reads back as 0.
            If Not startBit < 0 AndAlso Not startBit >= &HFF Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid("Wiegand Start Bit must be within the range 0 ~ 254.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF reads as 0; every other byte is returned as stored.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Integer
            Dim startBit As Integer = 0

            If value = &HFF Then
                startBit = 0
            Else
                startBit = value
            End If

            Return startBit
        End Function

        ''' <summary>
        ''' Only the low 8 bits are kept; a checked value fits without loss.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal startBit As Integer) As Byte
            Return CByte(startBit And &HFF)
        End Function
    End Class
End Namespace
