Imports com.cyteren.Extensions

Namespace com.cyteren
    Friend Class PostDataDelimiterTS100Series

        ' b6 b5 b4
        '  0  0  0 = None
        '  0  0  1 = Cr
        '  0  1  0 = Lf
        '  0  1  1 = CrLf
        '  1  0  0 = Tab
        Friend Enum Delimiter As Byte
            None = &H0 'b6 = 0, b5 = 0, b4 = 0
            Cr = &H10 'b6 = 0, b5 = 0, b4 = 1
            Lf = &H20 'b6 = 0, b5 = 1, b4 = 0
            CrLf = &H30 'b6 = 0, b5 = 1, b4 = 1
            Tab = &H40 'b6 = 1, b5 = 0, b4 = 0
        End Enum

        ''' <summary>
        ''' Valid only for the five member values &amp;H00, &amp;H10, &amp;H20, &amp;H30 and
        ''' &amp;H40. The value must already sit in bits 6..4, so 1 for Cr is rejected.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal Delimiter As Byte) As CheckValidResult
            Dim result As CheckValidResult = Nothing

            ' check if value has any value that is not currently definded.
            ' then the value is not valid.
            If System.Enum.IsDefined(GetType(Delimiter), Delimiter) Then
                result = CheckValidResult.IsValidObject
            Else
                result = New CheckValidResult(False, String.Format("Delimiter ({0}) is not defined.", Delimiter))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Bits outside 6..4 are dropped first, so other settings in the same byte do not matter;
        ''' for example &amp;H9A masks to &amp;H10, which is Cr. The patterns &amp;H50, &amp;H60 and
        ''' &amp;H70 are not members and read as CrLf.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            ' only bits 6, 5 and 4 define the delimiter.
            eepromByte = eepromByte And &H70

            Dim value As Delimiter = Delimiter.CrLf

            If System.Enum.IsDefined(GetType(Delimiter), eepromByte) Then
                value = CType(eepromByte, Delimiter)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Takes the currently stored byte so that only bits 6..4 change, following the table
        ''' above; for example Lf on an original &amp;H9A gives &amp;HAA. A delimiter that is not a
        ''' member matches no branch, and the original byte is returned as it was.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal postDataDelimiter As Byte, ByVal originalByteValue As Byte) As Byte
            If postDataDelimiter = Delimiter.None Then

                originalByteValue.SetBit(4, 0)
                originalByteValue.SetBit(5, 0)
                originalByteValue.SetBit(6, 0)

            ElseIf postDataDelimiter = Delimiter.Tab Then

                originalByteValue.SetBit(4, 0)
                originalByteValue.SetBit(5, 0)
                originalByteValue.SetBit(6, 1)

            ElseIf postDataDelimiter = Delimiter.Cr Then

                originalByteValue.SetBit(4, 1)
                originalByteValue.SetBit(5, 0)
                originalByteValue.SetBit(6, 0)

            ElseIf postDataDelimiter = Delimiter.Lf Then

                originalByteValue.SetBit(4, 0)
                originalByteValue.SetBit(5, 1)
                originalByteValue.SetBit(6, 0)

            ElseIf postDataDelimiter = Delimiter.CrLf Then

                originalByteValue.SetBit(4, 1)
                originalByteValue.SetBit(5, 1)
                originalByteValue.SetBit(6, 0)

            End If

            Return originalByteValue
        End Function

    End Class
End Namespace
