Namespace com.cyteren.Parameters.SR5
    ''' <summary>
    ''' Plain-text event settings; the constructor fixes the three values, but the public setters
    ''' can change them later.
    ''' </summary>
    Public Class TagDataPlainText
        Inherits BaseEvent

        Public Property EventTypePlainTextField1 As EventTypePlainTextFeild1Options
        Public Property OutputTID As Boolean
        Public Property OutputUserBank As Boolean

        ''' <summary>
        ''' Stores the three arguments unchanged, with no checks on them.
        ''' </summary>
        Public Sub New(feild1 As EventTypePlainTextFeild1Options, outputTID As Boolean, outputUserBank As Boolean)
            EventTypePlainTextField1 = feild1
            Me.OutputTID = outputTID
            Me.OutputUserBank = outputUserBank
        End Sub

        ''' <summary>
        ''' Friend copy constructor: copies the three property values from an existing instance, for
        ''' use only inside this assembly.
        ''' </summary>
        Friend Sub New(eventType As TagDataPlainText)
            EventTypePlainTextField1 = eventType.EventTypePlainTextField1
            OutputTID = eventType.OutputTID
            OutputUserBank = eventType.OutputUserBank
        End Sub
    End Class
End Namespace
