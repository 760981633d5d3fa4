Namespace com.cyteren
    Friend Class EpcBitStartSLR810Series

        Const DefaultValue As Integer = &H0

        ''' <summary>
        ''' The valid range is 0 to 495 inclusive.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal EpcBitStart As Integer) As CheckValidResult
            If EpcBitStart < 0 OrElse EpcBitStart > 495 Then
                Return New CheckValidResult(False, "Output EPC Bit Start must be within the range 0 ~ 495.")
            End If
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' Big-endian: {&amp;H00, &amp;HC8} gives 200. The erased pattern &amp;HFFFF reads as 0.
        ''' The array needs at least two bytes.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte()) As Integer
            Dim rtnV = eepromByte(0) * 256 + eepromByte(1)
            If rtnV = &HFFFF Then rtnV = DefaultValue
            Return rtnV
        End Function

        ''' <summary>
        ''' The high byte is written first. Example: 200 gives {&amp;H00, &amp;HC8}. Bits above 16
        ''' are masked off, so validate before writing.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal EpcBitStart As Integer) As Byte()
            Dim rtnV(1) As Byte
            rtnV(0) = CByte((EpcBitStart And &HFF00) >> 8)
            rtnV(1) = CByte(EpcBitStart And &HFF)
            Return rtnV
        End Function

    End Class
End Namespace
