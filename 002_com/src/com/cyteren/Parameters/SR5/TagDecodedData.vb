Namespace com.cyteren.Parameters.SR5
    Public Class TagDecodedData
        Inherits BaseEvent
        Property OutputTagRemovalEvent As Boolean

        ''' <summary>
        ''' Only the removal-event flag is configurable here, and the property keeps it writable
        ''' afterwards.
        ''' </summary>
        Public Sub New(tagRemovalEvent As Boolean)
            OutputTagRemovalEvent = tagRemovalEvent
        End Sub
    End Class
End Namespace
