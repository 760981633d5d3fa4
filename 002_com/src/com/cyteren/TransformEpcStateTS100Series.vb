Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class TransformEpcStateTS100Series

    ''' <summary>
    ''' Each value is the state of bit 2 in the setting byte: 1 for set and 0 for clear.
    ''' </summary>
    Friend Enum TransformEpcState As Byte
        Disabled = &H1
        CustomizedRead = &H0
    End Enum

    Friend Shared Function CheckIsValid(transformEpcState As Byte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        If [Enum].IsDefined(GetType(TransformEpcState), transformEpcState) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("Transform EPC State ({0}) is not defined.", transformEpcState))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        Dim result As TransformEpcState = TransformEpcState.Disabled
        ' Only bit 2 is inspected, so 0x04 reads as Disabled and 0x03 as CustomizedRead. The
        ' Disabled default above is always replaced.
        If (eepromByte And &H4) > 0 Then '&H4: Bit 2
            result = TransformEpcState.Disabled
        Else
            result = TransformEpcState.CustomizedRead
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(transformEpcStateValue As Byte, originalByteValue As Byte) As Byte
        ' Changes only bit 2 of the device byte and leaves the rest as read. A value other than 0
        ' or 1 matches neither branch and returns the byte as given.
        If transformEpcStateValue = TransformEpcState.Disabled Then
            originalByteValue.SetBit(2, 1)
        ElseIf transformEpcStateValue = TransformEpcState.CustomizedRead Then
            originalByteValue.SetBit(2, 0)
        End If
        Return originalByteValue
    End Function

End Class
End Namespace
