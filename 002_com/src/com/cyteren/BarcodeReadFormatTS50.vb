Namespace com.cyteren
    Friend Class BarcodeReadFormatTS50
        ''' <summary>
        ''' Members 0 to 3 mirror the two-bit barcode type field in byte 0x0C. &amp;H63 lies outside
        ''' that range, so it cannot clash with that field and stands for the format kept in byte
        ''' 0x09.
        ''' </summary>
        Friend Enum BarcodeReadFormat As Byte
            GTIN14 = &H3
            GTIN13 = &H2
            GTIN12 = &H1
            GTIN8 = &H0
            AI01_GTIN_AI21_SerialNumber = &H63
        End Enum

        Friend Enum BarcodeType0xC As Byte
            GTIN14 = &H3
            GTIN13 = &H2
            GTIN12 = &H1
            GTIN8 = &H0
        End Enum

        Friend Enum GTINFormats0x9 As Byte
            GTINOnly = &HFF
            AI01_GTIN_AI21_SerialNumber = &H1
        End Enum

        Friend Shared Function CheckIsValid(ByVal BarcodeType As Byte) As CheckValidResult

            Dim valid As CheckValidResult = Nothing

            If [Enum].IsDefined(GetType(BarcodeReadFormat), BarcodeType) Then
                valid = CheckValidResult.IsValidObject
            Else
                valid = New CheckValidResult(False, String.Format("Barcode Read Format ({0}) is not defined.", BarcodeType))
            End If

            Return valid

        End Function

        ''' <summary>
        ''' Merges two EEPROM bytes. Byte 0x09 takes precedence when it holds the AI01 code
        ''' (&amp;H1); otherwise the two low bits of 0x0C give the GTIN type. Example: 0x0C =
        ''' &amp;H06 and 0x09 = &amp;HFF give bits &amp;H2, so the result is GTIN13.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte0x0C As Byte, ByVal eepromByte0x09 As Byte) As BarcodeReadFormat
            Dim bc As Byte = eepromByte0x0C And &H3
            Dim bcType0xC As BarcodeType0xC = BarcodeType0xC.GTIN14
            If [Enum].IsDefined(GetType(BarcodeType0xC), bc) Then
                bcType0xC = bc
            End If
            Dim gt As Byte = eepromByte0x09
            Dim gtType0x9 As GTINFormats0x9 = GTINFormats0x9.GTINOnly
            ' Any byte 0x09 value other than &HFF or &H1 falls back to GTINOnly, so the result
            ' then comes from byte 0x0C.
            If [Enum].IsDefined(GetType(GTINFormats0x9), gt) Then
                gtType0x9 = gt
            End If

            Dim OutValue As BarcodeReadFormat = BarcodeReadFormat.GTIN14
            If gtType0x9 = GTINFormats0x9.AI01_GTIN_AI21_SerialNumber Then
                OutValue = BarcodeReadFormat.AI01_GTIN_AI21_SerialNumber
            Else
                OutValue = bcType0xC
            End If
            Return OutValue
        End Function

        ''' <summary>
        ''' Keeps bits 2 to 7 of the current byte and replaces bits 0 and 1. Example: original
        ''' &amp;HF5 with GTIN13 (2) gives &amp;HF5 And &amp;HFC = &amp;HF4, then Or 2 = &amp;HF6.
        ''' </summary>
        Friend Shared Function ValueToByte0x0C(ByVal BarcodeReadFormat As Byte, ByVal originalByteValue As Byte) As Byte
            Dim bc As Integer = CInt(BarcodeReadFormat)

            originalByteValue = originalByteValue And &HFC
            originalByteValue = originalByteValue Or (bc And &H3)

            Return originalByteValue
        End Function

        ''' <summary>
        ''' Only the combined value &amp;H63 writes &amp;H1. Every GTIN-only value writes &amp;HFF,
        ''' which ByteToValue reads back as GTINOnly, so both bytes must be written to round-trip a
        ''' setting.
        ''' </summary>
        Friend Shared Function ValueToByte0x09(ByVal value As Byte) As Byte
            Dim OutData As Byte = &HFF
            If value = &H63 Then OutData = &H1
            Return OutData
        End Function

    End Class
End Namespace
