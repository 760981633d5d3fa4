Namespace com.cyteren
    Friend Class FieldSeparatorTS100Series

        Private Const Disabled As Byte = &HFE
        Private Const DefaultValue As Byte = &HFF

        ''' <summary>
        ''' Every byte is accepted, including the two special values.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal fieldSeparator As Byte) As CheckValidResult
            Dim result As CheckValidResult = CheckValidResult.IsValidObject

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF (DefaultValue) reads as &amp;H2C, and &amp;HFE (Disabled) is kept so the caller
        ''' can tell a disabled separator apart. All other bytes pass through unchanged.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            If eepromByte = &HFF Then
                eepromByte = &H2C
            ElseIf eepromByte = &HFE Then
                eepromByte = &HFE
            End If

            Return eepromByte
        End Function

        Friend Shared Function ValueToByte(ByVal FieldSeparator As Byte) As Byte
            Return FieldSeparator
        End Function

    End Class
End Namespace
