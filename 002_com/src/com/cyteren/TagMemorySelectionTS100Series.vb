Namespace com.cyteren
Friend Class TagMemorySelectionTS100Series

    ''' <summary>
    ''' Each selection is a single bit within bits 0–3 of the setting byte.
    ''' </summary>
    Friend Enum MemoryBankSelection As Byte
        PC = &H1
        EPC = &H2
        TID = &H4
        EPC_ASCII = &H8
    End Enum

    ''' <summary>
    ''' Bits 0–3 and 7 are taken from the selection. Bits 4–6 belong to another setting and are
    ''' carried over from the device byte.
    ''' </summary>
    Private Const MASK_MEMORY_BANK_SELECTION As Integer = &H8F
    Private Const MASK_POST_DATA_DELIMITER As Integer = &H70

    Friend Shared Function CheckIsValid(value As HashSet(Of Byte)) As CheckValidResult
        Dim result As New CheckValidResult()
        result.SetValid()
        If value IsNot Nothing AndAlso value.Count > 0 Then
            ' Every byte in the set has to be 1, 2, 4 or 8; a combined value such as 3 is not
            ' defined and fails.
            For Each item As Byte In value
                Dim mBank As MemoryBankSelection = item
                If [Enum].IsDefined(GetType(MemoryBankSelection), mBank) = False Then
                    result.SetInvalid(String.Format("Memory Bank Selection ({0}) is not defined.", mBank))
                    Exit For
                End If
            Next
            If result.Valid Then
                ' EPC_ASCII must be the only member, while PC, EPC and TID may be combined freely.
                If value.Contains(MemoryBankSelection.EPC_ASCII) AndAlso value.Count > 1 Then
                    result.SetInvalid(String.Format("Memory Bank Selection {0} can not co-exist with others.", MemoryBankSelection.EPC_ASCII))
                End If
            End If
        Else
            result.SetInvalid("Memory Bank Selection can not be null or empty.")
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As HashSet(Of Byte)
        Dim result As New HashSet(Of Byte)()

        ' Example: 0x37 masks to 0x07, giving PC, EPC and TID. Bit 7 survives the mask and the
        ' loop but has no Case, so it adds nothing.
        Dim value As Integer = eepromByte And MASK_MEMORY_BANK_SELECTION
        Dim bitValue As Boolean = False
        For i As Integer = 0 To 7 Step 1
            'Exclude bit 4,5 and 6
            If i > 3 AndAlso i < 7 Then Continue For
            bitValue = ((value >> i) And &H1) <> 0
            If bitValue Then
                Select Case i
                    Case 0
                        result.Add(MemoryBankSelection.PC)
                    Case 1
                        result.Add(MemoryBankSelection.EPC)
                    Case 2
                        result.Add(MemoryBankSelection.TID)
                    Case 3
                        result.Add(MemoryBankSelection.EPC_ASCII)
                End Select
            End If
        Next
        ' Mirrors the rule in CheckIsValid: when bit 3 is set, the other bank bits are discarded,
        ' so 0x0A reads as EPC_ASCII alone.
        If result.Contains(MemoryBankSelection.EPC_ASCII) Then
            result.Clear()
            result.Add(MemoryBankSelection.EPC_ASCII)
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(tagMemorySelection As HashSet(Of Byte), originalByteValue As Byte) As Byte
        Dim result As Byte = 0
        For Each item As MemoryBankSelection In tagMemorySelection
            result = result Or item
        Next
        ' Example: {PC, TID} with original 0x5F gives 0x05 Or 0x50 = 0x55. Bit 7 of the original
        ' is not carried over, and an empty set writes only the preserved bits 4–6.
        result = (result And MASK_MEMORY_BANK_SELECTION) Or (originalByteValue And MASK_POST_DATA_DELIMITER)
        Return result
    End Function

End Class
End Namespace
