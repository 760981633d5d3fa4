Namespace com.cyteren.Parameters.TS100

    ''' <summary>
    ''' PC and EPC are constants that are always True. Only the TID and tag-removal flags vary, and
    ''' the constructor sets both of them.
    ''' </summary>
    Public Class TagRawData
        Public Const OutputPC As Boolean = True
        Public Const OutputEPC As Boolean = True
        Public Property OutputTID As Boolean
        Public Property OutputTagRemovalEvent As Boolean

        Public Sub New(tid As Boolean, tagRemovalEvent As Boolean)
            OutputTID = tid
            OutputTagRemovalEvent = tagRemovalEvent
        End Sub

    End Class
End Namespace
