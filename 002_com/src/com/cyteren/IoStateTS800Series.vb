Namespace com.cyteren
    Partial Friend Class IoStateTS800Series
        Inherits AgentBase

        ''' <summary>
        ''' The values double as UM800L pin numbers and as indices into its status list. Index 3 is
        ''' skipped, so Input_Pin_0 is index 4.
        ''' </summary>
        Friend Enum IONumber
            Output_Pin_0 = 0
            Output_Pin_1 = 1
            Output_Pin_2 = 2

            Input_Pin_0 = 4
        End Enum

        Friend Sub New(ByVal reader As UM800L)
            MyBase.New(reader)
        End Sub

        ''' <summary>
        ''' Both enums are checked before the reader is touched. An undefined pin or state raises
        ''' ERR_PARAM and returns False without a hardware call. A failed hardware call raises the
        ''' reader's own error instead.
        ''' </summary>
        Friend Function SetIOState(ByVal pinNumber As IONumber, ByVal pinState As Parameters.IOState) As Boolean

            Dim rtnV As Boolean = False

            rtnV = [Enum].IsDefined(GetType(IONumber), pinNumber)
            If rtnV Then
                rtnV = [Enum].IsDefined(GetType(Parameters.IOState), pinState)
                If rtnV Then

                    ' The casts map by numeric value, so IONumber and IOState values are passed to
                    ' the reader unchanged.
                    rtnV = _um800l.GPIOSetOutputAction(CType(pinNumber, UM800L.GPIOPinNoConstants), CType(pinState, UM800L.GPIOActionConstants))
                    If Not rtnV Then
                        Me.RaiseOnUM800LError()
                    End If
                Else
                    Me.RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
                End If
            Else
                Me.RaiseOnError(New ErrorEventArgs(Parameters.ErrorCode.ERR_PARAM, ""))
            End If

            Return rtnV

        End Function

        ''' <summary>
        ''' When the reader returns no status list, this raises the reader error and returns
        ''' Nothing, so callers must check for Nothing.
        ''' </summary>
        Friend Function GetIOState() As GPIOState
            Dim objs As UM800L.GPIOStatusList = _um800l.GPIOGetStatus()
            Dim gs As GPIOState = Nothing
            If Not objs Is Nothing Then
                gs = New GPIOState
                ' Fixed indices 0, 1, 2 and 4 follow IONumber, so the list must hold at least five
                ' entries.
                gs.Outputs.Add(Me.ConvertIoStatus(objs.Item(0).Status))
                gs.Outputs.Add(Me.ConvertIoStatus(objs.Item(1).Status))
                gs.Outputs.Add(Me.ConvertIoStatus(objs.Item(2).Status))
                gs.Inputs.Add(Me.ConvertIoStatus(objs.Item(4).Status))
            Else
                RaiseOnUM800LError()
            End If
            Return gs
        End Function

        ''' <summary>
        ''' Only High maps to High; every other status is reported as Low.
        ''' </summary>
        Private Function ConvertIoStatus(ByVal state As UM800L.GPIOStatusConstants) As Parameters.IOState

            Dim rtnV As Parameters.IOState = Nothing

            If state = UM800L.GPIOStatusConstants.High Then
                rtnV = Parameters.IOState.High
            Else
                rtnV = Parameters.IOState.Low
            End If

            Return rtnV
        End Function

        Friend Overrides Sub ClearMemory()

        End Sub
    End Class
End Namespace
