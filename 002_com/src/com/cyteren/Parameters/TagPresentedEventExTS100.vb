Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Declares no members of its own beyond those of BaseEvent.
    ''' </summary>
    Public Class TagPresentedEventExTS100 : Inherits BaseEvent

    End Class
End Namespace
