Namespace com.cyteren
Friend Class ScanModeTS800Series

    ''' <summary>
    ''' Only two stored values have a meaning: 0x00 and 0xFF.
    ''' </summary>
    Private Enum ScanMode As Byte
        Trigger_A_LevelControl = &H0
        AlwaysScan = &HFF
    End Enum

    Friend Shared Function CheckIsValid(scanMode As Byte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        ' Any byte other than 0x00 or 0xFF fails, for example 0x01.
        If [Enum].IsDefined(GetType(ScanMode), scanMode) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("Scan Mode ({0}) is not defined.", scanMode))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        If CheckIsValid(eepromByte).Valid = False Then
            ' Undefined bytes fall back to 0xFF, so a reading is always one of the two modes.
            eepromByte = ScanMode.AlwaysScan
        End If
        Dim result As Byte = eepromByte
        Return result
    End Function

    Friend Shared Function ValueToByte(scanMode As Byte) As Byte
        ' Written unchanged, with no check of its own.
        Dim result As Byte = scanMode
        Return result
    End Function

End Class
End Namespace
