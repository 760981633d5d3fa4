Namespace com.cyteren
    Friend Class EpcTextStartSLR810Series

        Const DefaultValue As Byte = &H0

        ''' <summary>
        ''' A Byte cannot be negative, so only the limit of 160 can reject a value.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal epcTextStart As Byte) As CheckValidResult
            If epcTextStart < 0 OrElse epcTextStart > 160 Then
                Return New CheckValidResult(False, "EPC Text Start must be within the range 0 ~ 160.")
            End If
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' The erased byte &amp;HFF reads as 0. Any other byte, even one above 160, is returned
        ''' unchanged.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            If eepromByte = &HFF Then eepromByte = DefaultValue
            Return eepromByte
        End Function

        Friend Shared Function ValueToByte(ByVal epcTextStart As Byte) As Byte
            Return epcTextStart
        End Function

    End Class
End Namespace
