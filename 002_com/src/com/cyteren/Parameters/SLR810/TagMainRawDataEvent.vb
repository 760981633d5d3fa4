Imports com.cyteren.Parameters

Namespace com.cyteren.Parameters.SLR810
    Public Class TagMainRawDataEvent
        Inherits BaseEvent

        Public Property OutputTID As Boolean
        ''' <summary>
        ''' Whether a tag leaving the reader is reported as its own event.
        ''' </summary>
        Public Property OutputTagRemovalEvent As Boolean

        ''' <summary>
        ''' Removal reporting defaults to True, so a caller that passes only outputTID still gets
        ''' removal events.
        ''' </summary>
        Public Sub New(ByVal outputTID As Boolean, Optional outputTagRemovalEvent As Boolean = True)
            Me.OutputTID = outputTID
            Me.OutputTagRemovalEvent = outputTagRemovalEvent
        End Sub

        ''' <summary>
        ''' Builds from another instance; passing Nothing throws a NullReferenceException.
        ''' </summary>
        Friend Sub New(ByVal eventType As TagMainRawDataEvent)
            OutputTID = eventType.OutputTID
            OutputTagRemovalEvent = eventType.OutputTagRemovalEvent
        End Sub
    End Class
End Namespace
