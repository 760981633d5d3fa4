Imports com.cyteren.Parameters.TS800

Namespace com.cyteren.Parameters.TS800_60
    ''' <summary>
    ''' GPIOState in TS800 60 environment
    ''' </summary>
    Public Class GPIOState

        ''' <summary>
        ''' The four pin states are ReadOnly auto-properties. Only the Friend constructors below set
        ''' them, so code outside this assembly can read an instance but cannot build or change one.
        ''' </summary>
        Public ReadOnly Property OutputPin0State As IOState
        Public ReadOnly Property OutputPin1State As IOState
        Public ReadOnly Property OutputPin2State As IOState
        Public ReadOnly Property InputPin0State As IOState

        ''' <summary>
        ''' Writes each argument to the hidden backing field of its ReadOnly property, in the order
        ''' output pins 0, 1 and 2, then input pin 0.
        ''' </summary>
        Friend Sub New(OutputPin0 As IOState, OutputPin1 As IOState, OutputPin2 As IOState, InputPin0 As IOState)
            Me._OutputPin0State = OutputPin0
            Me._OutputPin1State = OutputPin1
            Me._OutputPin2State = OutputPin2
            Me._InputPin0State = InputPin0
        End Sub

        ''' <summary>
        ''' Copies the four states one for one from the same-named TS800 type. It is qualified as
        ''' TS800.GPIOState because this class also has that name.
        ''' </summary>
        Friend Sub New(ts800IoState As TS800.GPIOState)
            Me._OutputPin0State = ts800IoState.OutputPin0State
            Me._OutputPin1State = ts800IoState.OutputPin1State
            Me._OutputPin2State = ts800IoState.OutputPin2State
            Me._InputPin0State = ts800IoState.InputPin0State
        End Sub

    End Class

End Namespace
