Namespace com.cyteren.Parameters.TS800_60

    ''' <summary>
    ''' when presenting a tag, you could contextualize the TagRemovalEvent and TID as type of "Tag Presented Event"
    ''' </summary>
    Public Class TagPresentedEvent
		Inherits TS100.TagPresentedEventTS100

		Public Sub New(outputTagRemovalEvent As Boolean, outputTID As Boolean)
			MyBase.New(outputTagRemovalEvent, outputTID)
		End Sub

		''' <summary>
		''' With no explicit MyBase call, this first runs the base class's parameterless
		''' constructor. It then copies both flags, so an existing TS100 event can be rewrapped as
		''' this type.
		''' </summary>
		Public Sub New(eventType As TS100.TagPresentedEventTS100)
			Me.OutputTagRemovalEvent = eventType.OutputTagRemovalEvent
			Me.OutputTID = eventType.OutputTID
		End Sub
    End Class

End Namespace
