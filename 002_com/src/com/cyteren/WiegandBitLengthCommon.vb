Namespace com.cyteren
    Friend Class WiegandBitLengthCommon
        ''' <summary>
        ''' Smallest bit length accepted; an unset (&amp;HFF) byte also reads as this value.
        ''' </summary>
        Const MinLength As Integer = 24
        ''' <summary>
        ''' Valid from MinLength (24) to 255 inclusive; the parameter named startBit holds the bit
        ''' length here.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal startBit As Integer) As CheckValidResult
            Dim result As New CheckValidResult

            If startBit >= MinLength AndAlso Not startBit > &HFF Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid(String.Format("Wiegand Bit Length must be within the range {0} ~ 255.", MinLength))
            End If

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF reads as 24; any other byte, even one below 24, is returned as stored without a
        ''' check.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Integer
            Dim bitLen As Integer = MinLength

            If value = &HFF Then
                bitLen = MinLength
            Else
                bitLen = value
            End If

            Return bitLen
        End Function

        ''' <summary>
        ''' Keeps only the low 8 bits, so a value should pass CheckIsValid before it is written.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal startBit As Integer) As Byte

            Return CByte(startBit And &HFF)
        End Function

    End Class
End Namespace
