Namespace com.cyteren
    Friend Class DeviceIdCommon

        ''' <summary>
        ''' Every byte value 0 to 255 is accepted as a device ID.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal deviceId As Byte) As CheckValidResult
            Dim valid As CheckValidResult = Nothing
            valid = New CheckValidResult(True, "")
            Return valid
        End Function

        ''' <summary>
        ''' The ID is stored and written as the raw byte with no default or mapping, so read and
        ''' write are exact inverses.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            Return eepromByte
        End Function

        Friend Shared Function ValueToByte(ByVal linkFrequency As Byte) As Byte
            Return linkFrequency
        End Function

    End Class
End Namespace
