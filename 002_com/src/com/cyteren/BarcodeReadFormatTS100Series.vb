Namespace com.cyteren
    Friend Class BarcodeReadFormatTS100Series

        Friend Enum BarcodeType As Byte
            GTIN14 = &H3
            GTIN13 = &H2
            GTIN12 = &H1
            GTIN8 = &H0
        End Enum

        Friend Shared Function CheckIsValid(ByVal BarcodeType As Byte) As CheckValidResult

            Dim valid As CheckValidResult = Nothing

            If [Enum].IsDefined(GetType(BarcodeType), BarcodeType) Then
                valid = CheckValidResult.IsValidObject
            Else
                valid = New CheckValidResult(False, String.Format("Barcode Read Format ({0}) is not defined.", BarcodeType))
            End If

            Return valid

        End Function

        ''' <summary>
        ''' Only bits 0 and 1 carry the type. After masking, every result is 0 to 3, and all of
        ''' these are defined. Example: &amp;H5E And &amp;H3 = &amp;H2, which is GTIN13.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            eepromByte = eepromByte And &H3
            Dim rtnV As BarcodeType = BarcodeType.GTIN14

            If [Enum].IsDefined(GetType(BarcodeType), eepromByte) Then
                rtnV = eepromByte
            End If

            Return rtnV
        End Function

        ''' <summary>
        ''' Bits 2 to 7 of the current byte are preserved, so the caller must pass the byte as read.
        ''' Example: &amp;HF8 with GTIN14 (3) gives &amp;HF8 And &amp;HFC = &amp;HF8, then Or 3 =
        ''' &amp;HFB.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal BarcodeReadFormat As Byte, ByVal originalByteValue As Byte) As Byte
            Dim bc As Integer = CInt(BarcodeReadFormat)

            originalByteValue = originalByteValue And &HFC
            originalByteValue = originalByteValue Or bc

            Return originalByteValue
        End Function


    End Class
End Namespace
