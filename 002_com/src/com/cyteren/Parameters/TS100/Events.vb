Namespace com.cyteren.Parameters.TS100

    ''' <summary>
    ''' Tag Presented Event
    ''' </summary>
    Public Class TagPresentedEvent
        Inherits TagPresentedEventTS100

        ''' <summary>
        ''' Both flags are passed straight to the TagPresentedEventTS100 constructor.
        ''' </summary>
        Public Sub New(ByVal outputTagRemovalEvent As Boolean, outputTID As Boolean)
            MyBase.New(outputTagRemovalEvent, outputTID)
        End Sub
        ''' <summary>
        ''' Turns any TagPresentedEventTS100 into this type: the base parameterless constructor
        ''' runs, and then both flags are copied from the source.
        ''' </summary>
        Friend Sub New(eventType As TagPresentedEventTS100)
            MyBase.New()
            Me.OutputTagRemovalEvent = eventType.OutputTagRemovalEvent
            Me.OutputTID = eventType.OutputTID
        End Sub
    End Class

    ''' <summary>
    ''' Tag Presented Event (EX)
    ''' </summary>
    Public Class TagPresentedEventEx
        Inherits TagPresentedEventExTS100
        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Namespace
