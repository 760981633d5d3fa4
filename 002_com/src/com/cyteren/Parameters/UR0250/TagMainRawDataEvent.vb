Namespace com.cyteren.Parameters.UR0250
''' <summary>
''' Specify the output of the Tag Main Raw Data Events.
''' </summary>
Public Class TagMainRawDataEvent
    Inherits BaseEvent

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TagMainRawDataEvent"/> class.
    ''' </summary>
    ''' <param name="outputTagRemovalEvent">Sets or gets the status to whether or not a tag removal event is output.</param>
    ''' <param name="outputTID">Sets or gets the status to whether or not output Tag Transponder ID (TID).</param>
    ''' <param name="outputUserBank">Sets or gets the status to whether or not output User Bank Data.</param>
    Public Sub New(ByVal outputTagRemovalEvent As Boolean _
                   , ByVal outputTID As Boolean _
                   , ByVal outputUserBank As Boolean)
        ' The three flags are independent and are accepted without checks, so all eight True/False
        ' combinations are valid; for example, False, True, True reports TID and user-bank data
        ' but no removal events.
        Me.OutputTagRemovalEvent = outputTagRemovalEvent
        Me.OutputTID = outputTID
        ' These assignments do not depend on each other, so their order has no effect on the
        ' result.
        Me.OutputUserBank = outputUserBank
    End Sub

    ''' <summary>
    ''' Sets or gets the status to whether or not tag removal event is output.
    ''' </summary>
    ''' <value>Boolean flag</value>
    ''' <returns>Boolean flag</returns>
    Public Property OutputTagRemovalEvent As Boolean

    ''' <summary>
    ''' Sets or gets the status to whether or not output Tag Transponder ID (TID).
    ''' </summary>
    ''' <value>Boolean flag</value>
    ''' <returns>Boolean flag</returns>
    Public Property OutputTID As Boolean

    ''' <summary>
    ''' Sets or gets the status to whether or not output User Bank Data.
    ''' </summary>
    ''' <value>Boolean flag</value>
    ''' <returns>Boolean flag</returns>
    Public Property OutputUserBank As Boolean

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TagMainRawDataEvent"/> class.
    ''' </summary>
    ''' <param name="eventType">TagMainRawDataEvent Object to copy from</param>
    Friend Sub New(ByVal eventType As TagMainRawDataEvent)
        ' Copies from another instance without a Nothing check, so passing Nothing raises a
        ' NullReferenceException; being Friend, only code in this assembly can call it.
        Me.OutputTagRemovalEvent = eventType.OutputTagRemovalEvent
        Me.OutputTID = eventType.OutputTID
        ' Each flag is copied one by one, so any flag added to this class must also be copied
        ' here, or the copy would keep its default of False.
        Me.OutputUserBank = eventType.OutputUserBank
    End Sub

End Class
End Namespace
