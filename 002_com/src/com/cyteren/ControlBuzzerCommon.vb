Namespace com.cyteren
    ''' <summary>
    ''' Plays one buzzer action and then always returns the buzzer to Auto.
    ''' </summary>
    Friend Class ControlBuzzerCommon
        Inherits AgentBase

        Friend Sub New(ByVal um800l As UM800L)
            MyBase.New(um800l)
        End Sub

        Friend Enum BuzzerAction As Integer
            Success = 0
            Failure = 1
            Disable = 254
            Auto = 255
        End Enum

        Friend Function ControlBuzzer(ByVal action As Integer) As Boolean
            ' Only 0, 1, 254 and 255 pass; any other value raises OnError with ERR_PARAM and
            ' returns False.
            Dim paremeterCorrect As Boolean = [Enum].IsDefined(GetType(BuzzerAction), action)
            If paremeterCorrect Then
                paremeterCorrect = _um800l.BuzzerControl(CType(CByte(action), UM800L.DefaultBeepActionConstants))
                If Not paremeterCorrect Then
                    RaiseOnUM800LError()
                End If
                ' The second call restores Auto even when the first failed, so the return value
                ' reflects only this Auto call; a failure of the first call is seen only through
                ' OnUM800LError.
                paremeterCorrect = _um800l.BuzzerControl(CType(BuzzerAction.Auto, UM800L.DefaultBeepActionConstants))
                If Not paremeterCorrect Then
                    RaiseOnUM800LError()
                End If
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            Return paremeterCorrect
        End Function

        Friend Overrides Sub ClearMemory()

        End Sub
    End Class
End Namespace
