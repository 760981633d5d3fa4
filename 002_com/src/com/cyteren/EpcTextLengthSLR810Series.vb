Namespace com.cyteren
    Friend Class EpcTextLengthSLR810Series

        Const DefaultValue As Byte = &H0

        ''' <summary>
        ''' A Byte cannot be negative, so only the upper limit of 160 can fail.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal epcTextLength As Byte) As CheckValidResult
            If epcTextLength < 0 OrElse epcTextLength > 160 Then
                Return New CheckValidResult(False, "Text Length must be within the range 0 ~ 160.")
            End If
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Only the erased value &amp;HFF maps to 0. Other out-of-range bytes, such as &amp;HC8,
        ''' are returned as they are.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            If eepromByte = &HFF Then eepromByte = DefaultValue
            Return eepromByte
        End Function

        ''' <summary>
        ''' Written unchanged; call CheckIsValid first.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal epcTextLength As Byte) As Byte
            Return epcTextLength
        End Function

    End Class
End Namespace
