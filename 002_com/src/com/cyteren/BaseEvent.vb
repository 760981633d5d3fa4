Namespace com.cyteren
    Public Class BaseEvent
        ''' <summary>
        ''' Friend, so only code in this assembly can call it, including through subclasses.
        ''' </summary>
        Friend Sub New()

        End Sub
    End Class
End Namespace
