Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class USBInterfaceTS100Series

    ''' <summary>
    ''' The interface is bit 0 of the setting byte.
    ''' </summary>
    Friend Enum UsbInterface As Byte
        VirtualComPort = &H0
        HID = &H1
    End Enum

    Friend Shared Function CheckIsValid(UsbInterface As Byte) As CheckValidResult
        Dim result As New CheckValidResult()
        If [Enum].IsDefined(GetType(UsbInterface), UsbInterface) Then
            result = CheckValidResult.IsValidObject
        Else
            result.SetInvalid(String.Format("USB Interface ({0}) is not defined.", UsbInterface))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        Dim result As UsbInterface = UsbInterface.HID
        ' Bits 1–7 are dropped, so 0x83 reads as HID. Both 0 and 1 are defined, so the HID default
        ' is always replaced.
        eepromByte = eepromByte And &H1
        If [Enum].IsDefined(GetType(UsbInterface), eepromByte) Then
            result = CType(eepromByte, UsbInterface)
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(UsbInterface As Byte, originalByteValue As Byte) As Byte
        ' Only bit 0 changes, set to the interface value; bits 1–7 stay as in the byte read from
        ' the device.
        originalByteValue.SetBit(0, UsbInterface)
        Return originalByteValue
    End Function

End Class
End Namespace
