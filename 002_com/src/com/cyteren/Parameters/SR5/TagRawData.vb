Namespace com.cyteren.Parameters.SR5
    Public Class TagRawData
        Inherits BaseEvent
        ''' <summary>
        ''' PC and EPC output are constants, so these settings always include them; only the three
        ''' properties below can be toggled.
        ''' </summary>
        Public Const OutputPC As Boolean = True
        Public Const OutputEPC As Boolean = True
        Property OutputTID As Boolean
        Property OutputUserBank As Boolean
        Property OutputTagRemovalEvent As Boolean

        ''' <summary>
        ''' Sets the three toggles in parameter order: TID, user bank, removal event.
        ''' </summary>
        Public Sub New(tid As Boolean, outputUserBank As Boolean, tagRemovalEvent As Boolean)
            OutputTID = tid
            Me.OutputUserBank = outputUserBank
            OutputTagRemovalEvent = tagRemovalEvent
        End Sub
    End Class
End Namespace
