Namespace com.cyteren
Friend Class SessionCommon

    ''' <summary>
    ''' The session occupies the low three bits of its byte; only the values 0–4 are defined.
    ''' </summary>
    Friend Enum Session As Byte
        S0 = &H0
        S1 = &H1
        S2 = &H2
        S3 = &H3
        SL = &H4
    End Enum

    Friend Shared Function CheckIsValid(session As Byte) As CheckValidResult
        Dim result As CheckValidResult = Nothing
        If [Enum].IsDefined(GetType(Session), session) Then
            result = CheckValidResult.IsValidObject
        Else
            result = New CheckValidResult(False, String.Format("Session ({0}) is not defined.", session))
        End If
        Return result
    End Function

    Friend Shared Function ByteToValue(eepromByte As Byte) As Byte
        Dim result As Session = Session.S0
        ' Bits 3–7 belong to other settings and are dropped; a masked value of 5, 6 or 7 reads as
        ' S0. For example, 0x1C masks to 4, giving SL.
        eepromByte = eepromByte And &H7
        If [Enum].IsDefined(GetType(Session), eepromByte) Then
            result = CType(eepromByte, Session)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Replaces only the low three bits and keeps bits 3–7 of the byte read from the device; for
    ''' example, 0x1D with SL (4) gives 0x1C. The session is ORed in unmasked, so it has to be a
    ''' validated value from 0 to 4.
    ''' </summary>
    Friend Shared Function ValueToByte(session As Byte, originalByteValue As Byte) As Byte
        Dim sessionInt As Integer = CInt(session)
        originalByteValue = originalByteValue And &HF8
        originalByteValue = originalByteValue Or sessionInt
        Return originalByteValue
    End Function

    Friend Shared Function SessionAndTargetValid(session As SessionCommon.Session, target As TargetCommon.Target) As CheckValidResult
        Dim checkResult As New CheckValidResult()
        checkResult.SetValid()
        ' When both values are defined, the target is tested against A, B and A_B. These share the
        ' values 0, 1 and 2 with deSL, SL and SL_deSL, so SL accepts the same bytes as S0–S3.
        If SessionCommon.CheckIsValid(session).Valid AndAlso TargetCommon.CheckIsValid(target).Valid Then
            If session = SessionCommon.Session.S0 OrElse session = SessionCommon.Session.S1 OrElse session = SessionCommon.Session.S2 OrElse session = SessionCommon.Session.S3 Then
                If target <> TargetCommon.Target.A AndAlso target <> TargetCommon.Target.B AndAlso target <> TargetCommon.Target.A_B Then
                    checkResult.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", TargetCommon.Target.A, TargetCommon.Target.B, TargetCommon.Target.A_B, session))
                End If
            ElseIf session = SessionCommon.Session.SL Then
                If target <> TargetCommon.Target.B AndAlso target <> TargetCommon.Target.A AndAlso target <> TargetCommon.Target.A_B Then
                    checkResult.SetInValid(String.Format("Target must be {0}, {1} or {2} when Session set to {3}", TargetCommon.Target.B, TargetCommon.Target.A, TargetCommon.Target.A_B, session))
                End If
            End If
        End If
        Return checkResult
    End Function

End Class
End Namespace
