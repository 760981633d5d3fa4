Namespace com.cyteren
Friend Class RxDecodeCommon

    Friend Enum RxDecodeType As Byte
        FM0 = 0
        Miller_2 = 1
        Miller_4 = 2
        Miller_8 = 3
    End Enum

    Friend Shared Function CheckIsValid(rxDecode As Byte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        ' Only 0–3 pass. The Byte argument matches the enum's underlying type, as IsDefined
        ' requires.
        If [Enum].IsDefined(GetType(RxDecodeType), rxDecode) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("RX Decode ({0}) is not defined.", rxDecode))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        ' Reuses the validation, so any byte outside 0–3, for example 0xFF, is replaced before it
        ' is returned.
        If CheckIsValid(eepromByte).Valid = False Then
            'EEPROM value is not defined, set as Miller 4
            eepromByte = RxDecodeType.Miller_4
        End If
        Dim result As Byte = eepromByte
        Return result
    End Function

    Friend Shared Function ValueToByte(RxDecode As Byte) As Byte
        ' No check or mapping happens here; CheckIsValid is the only gate for written values.
        Dim result As Byte = RxDecode
        Return result
    End Function

End Class
End Namespace
