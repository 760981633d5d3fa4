Namespace com.cyteren.Parameters.TS800
    ''' <summary>
    ''' Represent the tag presented event settings.
    ''' </summary>
    Public Class TagPresentedEvent
        Inherits TagPresentedEventTS800

#Region "Constructor"
        ''' <param name="outputTagRemovalEvent"></param>
        ''' <param name="outputTID"></param>
        ''' <param name="outputUserBank"></param>
        Public Sub New(ByVal outputTagRemovalEvent As Boolean, ByVal outputTID As Boolean, ByVal outputUserBank As Boolean)
            ' Hands the three flags to TagPresentedEventTS800 unchanged.
            MyBase.New(outputTagRemovalEvent, outputTID, outputUserBank)
        End Sub

        ''' <param name="eventType"></param>
        Friend Sub New(ByVal eventType As TagPresentedEventTS800)
            ' VB runs the base class's parameterless constructor implicitly before this line, then
            ' the three flags are copied one by one, turning a base-typed instance into this type;
            ' a Nothing argument throws NullReferenceException here.
            OutputTagRemovalEvent = eventType.OutputTagRemovalEvent
            OutputTID = eventType.OutputTID
            OutputUserBank = eventType.OutputUserBank
        End Sub
#End Region
    End Class
End Namespace
