Namespace com.cyteren
    Friend Class OutputFormatTS100Series
        ''' <summary>
        ''' Stored bytes are &amp;HFF for GTIN only and 1 for the AI01/AI21 format; no other byte is
        ''' a member.
        ''' </summary>
        Friend Enum GTINFormats As Byte
            GTINOnly = &HFF
            AI01_GTIN_AI21_SerialNumber = 1
        End Enum

        ''' <summary>
        ''' Valid only for &amp;HFF or 1; any other byte gives an invalid result that names it.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal outputFormat As Byte) As CheckValidResult
            Dim result As CheckValidResult = Nothing

            ' check if value has any value that is not currently definded.
            ' then the value is not valid.
            If System.Enum.IsDefined(GetType(GTINFormats), outputFormat) Then
                result = CheckValidResult.IsValidObject
            Else
                result = New CheckValidResult(False, String.Format("Output Format ({0}) is not defined.", outputFormat))
            End If

            Return result
        End Function

        ''' <summary>
        ''' An undefined byte falls back to GTINOnly, so the result is always &amp;HFF or 1; for
        ''' example 0 reads as &amp;HFF.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            Dim value As GTINFormats = GTINFormats.GTINOnly

            If System.Enum.IsDefined(GetType(GTINFormats), eepromByte) Then
                value = CType(eepromByte, GTINFormats)
            End If

            Return value
        End Function

        Friend Shared Function ValueToByte(ByVal outputFormat As Byte) As Byte
            Return outputFormat
        End Function
    End Class
End Namespace
