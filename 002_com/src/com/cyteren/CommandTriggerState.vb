Namespace com.cyteren
    ''' <summary>
    ''' Sets and reads the reader's command trigger through UM800L.Trigger, reporting an undefined
    ''' state as a parameter error and device failures through OnUM800LError.
    ''' </summary>
    Friend Class CommandTriggerState
        Inherits AgentBase


        Friend Sub New(ByVal um800l As UM800L)
            MyBase.New(um800l)
        End Sub


        Friend Overrides Sub ClearMemory()

        End Sub

        Public Enum State As Integer
            OFF = 0
            [ON] = 1
        End Enum

        Friend Function SetCommandTriggerState(ByVal triggerState As State) As Boolean
            ' Only OFF and ON pass; any other value raises OnError with ERR_PARAM and returns
            ' False without calling the device.
            Dim paremeterCorrect As Boolean = [Enum].IsDefined(GetType(State), triggerState)
            If paremeterCorrect Then
                ' The State value is cast straight to TriggerActionConstants, so OFF is sent as 0
                ' and ON as 1.
                paremeterCorrect = _um800l.Trigger(CByte(0), CType(triggerState, UM800L.TriggerActionConstants))
                If Not paremeterCorrect Then
                    RaiseOnUM800LError()
                End If
            Else
                RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If
            Return paremeterCorrect
        End Function

        Friend Function GetCommandTriggerState() As State
            Dim triggerStatus = _um800l.Trigger()
            Dim stateNumber As Integer
            ' With no status reply the result is the undefined State value -1, so callers must
            ' check for it before treating the value as OFF or ON.
            If triggerStatus Is Nothing Then
                stateNumber = -1
                RaiseOnUM800LError()
            Else
                stateNumber = CInt(CByte(triggerStatus.TriggerA))
            End If
            Return CType(stateNumber, State)
        End Function
    End Class
End Namespace
