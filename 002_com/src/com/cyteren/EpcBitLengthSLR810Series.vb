Namespace com.cyteren
    Friend Class EpcBitLengthSLR810Series

        Const DefaultValue As Integer = &H0

        ''' <summary>
        ''' The valid range is 0 to 496 inclusive.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal EpcBitLength As Integer) As CheckValidResult
            If EpcBitLength < 0 OrElse EpcBitLength > 496 Then
                Return New CheckValidResult(False, "Output EPC Bit Length must be within the range 0 ~ 496.")
            End If
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Big-endian: the first byte is the high byte. Example: {&amp;H01, &amp;H80} gives 384.
        ''' The erased pattern {&amp;HFF, &amp;HFF} gives &amp;HFFFF and reads as 0. The array needs
        ''' at least two bytes.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte()) As Integer
            Dim rtnV = eepromByte(0) * 256 + eepromByte(1)
            If rtnV = &HFFFF Then rtnV = DefaultValue
            Return rtnV
        End Function

        ''' <summary>
        ''' The high byte is written first. Example: 384 gives {&amp;H01, &amp;H80}. Bits above 16
        ''' are dropped by the masks, so the range comes only from CheckIsValid.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal EpcBitLength As Integer) As Byte()
            Dim rtnV(1) As Byte
            rtnV(0) = CByte((EpcBitLength And &HFF00) >> 8)
            rtnV(1) = CByte(EpcBitLength And &HFF)
            Return rtnV
        End Function

    End Class
End Namespace
