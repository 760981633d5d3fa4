Namespace com.cyteren.Parameters.UR0250
    ''' <summary>
    ''' Represent the GPIO state.
    ''' </summary>
    Public Class GPIOState

#Region "Properties"
#Region "OutputPin0State"
        ''' <summary>
        ''' Get the Output pin 0 state.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property OutputPin0State As IOState
#End Region
#Region "OutputPin1State"
        ''' <summary>
        ''' Get the Output pin 1 state.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property OutputPin1State As IOState
#End Region
#Region "OutputPin2State"
        ''' <summary>
        ''' Get the Output pin 2 state.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property OutputPin2State As IOState
#End Region
#Region "InputPin0State"
        ''' <summary>
        ''' Get the Input pin 0 state
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property InputPin0State As IOState
#End Region
#End Region

#Region "Constructor"
        ''' <param name="OutputPin0"></param>
        ''' <param name="OutputPin1"></param>
        ''' <param name="OutputPin2"></param>
        ''' <param name="InputPin0"></param>
        Friend Sub New(ByVal OutputPin0 As IOState, ByVal OutputPin1 As IOState, ByVal OutputPin2 As IOState, ByVal InputPin0 As IOState)
            ' ReadOnly auto-properties are filled here through their generated backing fields, so
            ' the four states are fixed once the object exists and describe the pins as they were
            ' when it was built.
            Me._OutputPin0State = OutputPin0
            Me._OutputPin1State = OutputPin1
            ' Parameters map one-to-one: OutputPin2 becomes OutputPin2State, and so on, with no
            ' validation or conversion.
            Me._OutputPin2State = OutputPin2
            ' All four parameters share the type IOState, so callers must keep the order of three
            ' outputs and then the input; a swap compiles without warning.
            Me._InputPin0State = InputPin0
        End Sub
#End Region
    End Class
End Namespace
