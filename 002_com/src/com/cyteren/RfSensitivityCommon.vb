Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class RfSensitivityCommon

    ''' <summary>
    ''' Signed values stored directly in the device byte. The steps between levels are uneven:
    ''' mostly 3 apart, but 1 between LEVEL_11 and LEVEL_10 and 2 between LEVEL_5 and LEVEL_4.
    ''' </summary>
    Friend Enum RfSensitivityLevel As SByte
        LEVEL_14_HIGHEST = -90
        LEVEL_13 = -87
        LEVEL_12 = -84
        LEVEL_11 = -81
        LEVEL_10 = -80
        LEVEL_9 = -77
        LEVEL_8 = -74
        LEVEL_7 = -71
        LEVEL_6 = -68
        LEVEL_5 = -65
        LEVEL_4 = -63
        LEVEL_3 = -60
        LEVEL_2 = -57
        LEVEL_1_LOWEST = -54
    End Enum

    Friend Shared Function CheckIsValid(rfSensitivity As SByte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        ' Only the 14 listed values pass. IsDefined accepts the argument because it is an SByte,
        ' the enum's underlying type.
        If [Enum].IsDefined(GetType(RfSensitivityLevel), rfSensitivity) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("RF Sensitivity ({0}) is not defined.", rfSensitivity))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As SByte
        ' This LEVEL_6 default is always replaced by one of the branches below.
        Dim result As SByte = RfSensitivityLevel.LEVEL_6
        ' The stored byte is taken as a signed value, so 0xB3 is −77.
        Dim rs As SByte = eepromByte.ToSByte()
        If [Enum].IsDefined(GetType(RfSensitivityLevel), rs) Then
            result = rs
        Else
            ' Undefined values round up to the next defined level toward −54. For example, −79
            ' falls through to LEVEL_9 (−77), −95 becomes −90, and anything above −54, including
            ' positive values, becomes LEVEL_1_LOWEST. No integer lies strictly between −81 and
            ' −80, so LEVEL_10 needs no branch of its own.
            If rs < RfSensitivityLevel.LEVEL_14_HIGHEST Then
                'RS < Rs.14 (Rs.14(-90) is highest Rs in DB), return -90
                result = RfSensitivityLevel.LEVEL_14_HIGHEST
            ElseIf rs < RfSensitivityLevel.LEVEL_13 Then
                'RS < Rs.13, return -87
                result = RfSensitivityLevel.LEVEL_13
            ElseIf rs < RfSensitivityLevel.LEVEL_12 Then
                'RS < Rs.12, return -84
                result = RfSensitivityLevel.LEVEL_12
            ElseIf rs < RfSensitivityLevel.LEVEL_11 Then
                'RS < Rs.11, return -81
                result = RfSensitivityLevel.LEVEL_11
            ElseIf rs < RfSensitivityLevel.LEVEL_9 Then
                'RS < Rs.9, return -77
                result = RfSensitivityLevel.LEVEL_9
            ElseIf rs < RfSensitivityLevel.LEVEL_8 Then
                'RS < Rs.8, return -74
                result = RfSensitivityLevel.LEVEL_8
            ElseIf rs < RfSensitivityLevel.LEVEL_7 Then
                'RS < Rs.7, return -71
                result = RfSensitivityLevel.LEVEL_7
            ElseIf rs < RfSensitivityLevel.LEVEL_6 Then
                'RS < Rs.6, return -68
                result = RfSensitivityLevel.LEVEL_6
            ElseIf rs < RfSensitivityLevel.LEVEL_5 Then
                'RS < Rs.5, return -65
                result = RfSensitivityLevel.LEVEL_5
            ElseIf rs < RfSensitivityLevel.LEVEL_4 Then
                'RS < Rs.4, return -63
                result = RfSensitivityLevel.LEVEL_4
            ElseIf rs < RfSensitivityLevel.LEVEL_3 Then
                'RS < Rs.3, return -60
                result = RfSensitivityLevel.LEVEL_3
            ElseIf rs < RfSensitivityLevel.LEVEL_2 Then
                'RS < Rs.2, return -57
                result = RfSensitivityLevel.LEVEL_2
            ElseIf rs < RfSensitivityLevel.LEVEL_1_LOWEST Then
                'RS < Rs.1, return -54
                result = RfSensitivityLevel.LEVEL_1_LOWEST
            Else
                'RS > Rs.1, return -54
                result = RfSensitivityLevel.LEVEL_1_LOWEST
            End If
        End If
        Return result
    End Function

    Friend Shared Function ValueToByte(rfSensitivity As SByte) As Byte
        ' The signed level goes back as its raw byte, so −90 is written as 0xA6.
        Return rfSensitivity.ToByte()
    End Function

End Class
End Namespace
