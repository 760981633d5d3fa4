Imports com.cyteren.Parameters

Namespace com.cyteren.Parameters.SLR810
    ''' <summary>
    ''' Settings for typing tag data out as keyboard text; there is no parameterless constructor, so
    ''' callers must pick both values when creating one.
    ''' </summary>
    Public Class TagMainKeyboardData
        Inherits BaseEvent

        Public Property TextOutputOption As TextOutputOptions
        Public Property OutputTID As Boolean

        Public Sub New(ByVal TextOutputOption As TextOutputOptions, ByVal outputTID As Boolean)
            Me.TextOutputOption = TextOutputOption
            Me.OutputTID = outputTID
        End Sub

        ''' <summary>
        ''' Copies both values from another instance; passing Nothing throws a
        ''' NullReferenceException when its first property is read.
        ''' </summary>
        Friend Sub New(ByVal eventType As TagMainKeyboardData)
            TextOutputOption = eventType.TextOutputOption
            OutputTID = eventType.OutputTID
        End Sub
    End Class
End Namespace
