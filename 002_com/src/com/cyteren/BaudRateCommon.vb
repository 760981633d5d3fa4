Namespace com.cyteren
    Friend Class BaudRateCommon

        ''' <summary>
        ''' Codes 4 to &amp;HA are the only accepted rates; 0 to 3 and anything above &amp;HA fail
        ''' CheckIsValid.
        ''' </summary>
        Friend Enum BaudRates As Byte
            _2400 = &H4
            _4800 = &H5
            _9600 = &H6
            _19200 = &H7
            _38400 = &H8
            _57600 = &H9
            _115200 = &HA
        End Enum

        Friend Shared Function CheckIsValid(ByVal baudRate As Byte) As CheckValidResult

            Dim valid As CheckValidResult = Nothing

            If [Enum].IsDefined(GetType(BaudRates), baudRate) Then
                valid = CheckValidResult.IsValidObject
            Else
                valid = New CheckValidResult(False, String.Format("Baud Rate ({0}) is not defined.", baudRate))
            End If

            Return valid

        End Function

        ''' <summary>
        ''' An undefined stored byte, for example &amp;H00 or an erased &amp;HFF, reads as &amp;HA
        ''' (115200), so a read never yields an undefined rate code.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            If Not CheckIsValid(eepromByte).Valid Then eepromByte = CByte(BaudRates._115200)
            Return eepromByte
        End Function

        ''' <summary>
        ''' The code is written unchanged; call CheckIsValid first.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal baudRate As Byte) As Byte
            Return baudRate
        End Function

    End Class
End Namespace
