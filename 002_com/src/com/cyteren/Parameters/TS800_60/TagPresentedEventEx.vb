Namespace com.cyteren.Parameters.TS800_60
    ''' <summary>
    ''' Contextualize the TagRemovalEvent and TID as type of "Tag Presented Event" plus the GPIO State
    ''' </summary>
    ''' <remarks>
    ''' GPIOState is not supported by TS100
    ''' </remarks>
	Public Class TagPresentedEventEx
		Inherits TS100.TagPresentedEventExTS100
		
		''' <summary>
		''' Public constructor for TagPresentedEventEx
		''' </summary>
		''' <remarks>
		''' GPIOState is not supported by TS100
		''' </remarks>
		Public Sub New()
			' Only passes through to the base parameterless constructor. This class declares no
			' members of its own, so all its state and defaults come from
			' TagPresentedEventExTS100.
			MyBase.New()
		End Sub
		
    End Class
End Namespace
