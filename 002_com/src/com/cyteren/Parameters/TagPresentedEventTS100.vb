Namespace com.cyteren.Parameters
    Public Class TagPresentedEventTS100 : Inherits BaseEvent
        Public Property OutputTagRemovalEvent As Boolean
        Public Property OutputTID As Boolean

        ''' <summary>
        ''' Leaves both flags False. The CES EventTypeToByte has no branch for this type and encodes
        ''' it as 0xFF.
        ''' </summary>
        Friend Sub New()

        End Sub

        Public Sub New(ByVal outputTagRemovalEvent As Boolean, ByVal outputTID As Boolean)
            Me.OutputTagRemovalEvent = outputTagRemovalEvent
            Me.OutputTID = outputTID
        End Sub
    End Class
End Namespace
