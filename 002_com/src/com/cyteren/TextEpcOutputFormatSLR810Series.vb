Namespace com.cyteren
    Friend Class TextEpcOutputFormatSLR810Series

        ''' <summary>
        ''' Only these two codes are defined. Any other stored byte reads as hexadecimal.
        ''' </summary>
        Friend Enum TextEPCBase As Byte
            HexadecimalDigits = &HFF
            DecimalDigits = &HFE
        End Enum

        Const DefaultValue As TextEPCBase = TextEPCBase.HexadecimalDigits

        ''' <summary>
        ''' Every value is accepted here, including numbers outside the enum.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal fieldSeparator As TextEPCBase) As CheckValidResult
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Example: &amp;H00 is undefined and reads as HexadecimalDigits, while &amp;HFE reads as
        ''' DecimalDigits.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As TextEPCBase
            Dim rtnV As TextEPCBase = DefaultValue
            If [Enum].IsDefined(GetType(TextEPCBase), eepromByte) Then
                rtnV = eepromByte
            End If
            Return rtnV
        End Function

        ''' <summary>
        ''' The enum value is the stored byte itself.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal base As TextEPCBase) As Byte
            Return CByte(base)
        End Function

    End Class
End Namespace
