Imports com.cyteren.Parameters

Namespace com.cyteren.Parameters.TS800_60

    ''' <summary>
    ''' The raw tag data items that are output under TS800(60)
    ''' </summary>
    Public Class TagRawData
        ''' <summary>
        ''' PC and EPC are Const, so they are always True and cannot be switched off. Only TID and
        ''' the tag-removal event can be configured, through the constructor or the properties.
        ''' </summary>
        Public Const OutputPC As Boolean = True
        Public Const OutputEPC As Boolean = True
        Public Property OutputTID As Boolean
        Public Property OutputTagRemovalEvent As Boolean

        Public Sub New(tid As Boolean, tagRemovalEvent As Boolean)
            Me.OutputTID = tid
            Me.OutputTagRemovalEvent = tagRemovalEvent
        End Sub
    End Class

End Namespace
