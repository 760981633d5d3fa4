Namespace com.cyteren

    Friend Class TagMemorySelectionTS50

        ''' <summary>
        ''' Bits 7 and 3..0 hold the memory bank selection, while bits 6..4
        ''' (MASK_POST_DATA_DELIMITER) are carried over from the stored byte on write.
        ''' </summary>
        Private Const MASK_MEMORY_BANK_SELECTION As Integer = &H8F
        Private Const MASK_POST_DATA_DELIMITER As Integer = &H70

        ''' <summary>
        ''' Each member is a single bit, so a selection is a set of these flags ORed into one byte.
        ''' </summary>
        Public Enum MemoryBankSelection
            PC = &H1
            EPC = &H2
            TID = &H4
            UserBank = &H80
        End Enum

        ''' <summary>
        ''' Invalid when the set is Nothing or empty, or when any entry is not exactly one member
        ''' value; the loop stops at the first bad entry and names it.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal value As HashSet(Of Byte)) As CheckValidResult
            Dim result As New CheckValidResult

            result.SetValid()

            If value IsNot Nothing AndAlso (value.Count > 0) Then
                For Each item As Byte In value
                    ' check if value has any value that is not currently definded.
                    ' then the value is not valid.
                    If Not System.Enum.IsDefined(GetType(MemoryBankSelection), CType(item, MemoryBankSelection)) Then
                        result.SetInValid(String.Format("Memory Bank Selection ({0}) is not defined.", item))
                        Exit For
                    End If
                Next

            Else
                result.SetInValid("Memory Bank Selection can not be null or empty.")
            End If

            Return result
        End Function

        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As HashSet(Of Byte)
            Dim memoryBankSelections As New HashSet(Of Byte)
            Dim maskEEPROMByte As Integer = eepromByte And MASK_MEMORY_BANK_SELECTION

            ' Each member whose bit is set in the byte is added; for example &H83 gives {&H01,
            ' &H02, &H80} (PC, EPC, UserBank), and bits 6..3 are ignored.
            For Each value As MemoryBankSelection In System.Enum.GetValues(GetType(MemoryBankSelection))
                If (value And eepromByte) > 0 Then
                    memoryBankSelections.Add(value)
                End If
            Next

            Return memoryBankSelections
        End Function

        ''' <summary>
        ''' Callers pass the byte currently stored so that its bits 6..4 survive; for example
        ''' selection {PC, TID} with original &amp;HF0 gives (&amp;H05 And &amp;H8F) Or &amp;H70 =
        ''' &amp;H75.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal tagMemorySelection As HashSet(Of Byte), ByVal originalByteValue As Byte) As Byte
            Dim memoryBankSelectionValue As Byte = &H0

            ' joint the selected memory bank.
            For Each item As MemoryBankSelection In tagMemorySelection
                memoryBankSelectionValue = memoryBankSelectionValue Or item
            Next

            ' mask the byte value with defined mask.
            memoryBankSelectionValue = memoryBankSelectionValue And MASK_MEMORY_BANK_SELECTION

            ' include original bits of RFU bits that are not used by RF Trigger GUI.
            originalByteValue = originalByteValue And MASK_POST_DATA_DELIMITER
            memoryBankSelectionValue = memoryBankSelectionValue Or originalByteValue

            Return memoryBankSelectionValue
        End Function

    End Class

End Namespace
