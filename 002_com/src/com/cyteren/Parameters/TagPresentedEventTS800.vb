Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Three output flags. The CES EventTypeToByte has no branch for this type, so it encodes it as
    ''' 0xFF.
    ''' </summary>
    Public Class TagPresentedEventTS800 : Inherits BaseEvent
        Public Property OutputTagRemovalEvent As Boolean

        Public Property OutputTID As Boolean

        Public Property OutputUserBank As Boolean

        ''' <summary>
        ''' Friend constructors. Parameters - none.
        ''' </summary>
        Friend Sub New()

        End Sub
        ''' <summary>
        ''' Public constructors.
        ''' </summary>
        Public Sub New(ByVal outputTagRemovalEvent As Boolean, ByVal outputTID As Boolean, ByVal outputUserBank As Boolean)
            ' All three flags come from the caller; the parameterless Friend constructor leaves
            ' them False.
            Me.OutputTagRemovalEvent = outputTagRemovalEvent
            Me.OutputTID = outputTID
            Me.OutputUserBank = outputUserBank
        End Sub

    End Class
End Namespace
