Namespace com.cyteren
    Friend Class LinkFrequencyCommon
        ''' <summary>
        ''' Members are the codes stored in the byte, not frequencies. Codes not listed (1, 2, 4, 5,
        ''' 7, 10, 11, 13, 14 and anything above 15) are rejected.
        ''' </summary>
        Friend Enum LinkFrequencyType As Byte
            LF_40kHz = 0
            LF_80kHz = 3
            LF_160kHz = 6
            LF_213_3kHz = 8
            LF_256kHz = 9
            LF_320kHz = 12
            LF_640kHz = 15
        End Enum

        Friend Shared Function CheckIsValid(ByVal linkFrequency As Byte) As CheckValidResult
            Dim result As CheckValidResult = Nothing

            ' check if value has any value that is not currently definded.
            ' then the value is not valid.
            If System.Enum.IsDefined(GetType(LinkFrequencyType), linkFrequency) Then
                result = CheckValidResult.IsValidObject
            Else
                result = New CheckValidResult(False, String.Format("Link Frequency ({0}) is not defined.", linkFrequency))
            End If

            Return result
        End Function

        ''' <summary>
        ''' An undefined code reads as 9 (LF_256kHz); for example a stored 5 becomes 9 while 12
        ''' stays 12.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            If Not CheckIsValid(eepromByte).Valid Then
                eepromByte = 9
            End If

            Return eepromByte
        End Function

        Friend Shared Function ValueToByte(ByVal linkFrequency As Byte) As Byte
            Return linkFrequency
        End Function
    End Class
End Namespace
