Namespace com.cyteren
''' <summary>
''' Event data for a sensor changing between covered and uncovered, adding that status to the base's
''' device and sensor numbers.
''' </summary>
<DebuggerNonUserCode, DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Status: {Status}")> _
Friend Class SersorStatusChangedArgs
    Inherits SersorEventArgsBase

#Region "Property"
    Public ReadOnly Status As SersorEventArgsBase.SersorIRStatus
#End Region

#Region "Main"
    ''' <summary>
    ''' Passes the identifiers to the base first.
    ''' </summary>
    Public Sub New(iDeviceID As Integer, iSensorID As SensorIDConstants, iStatus As SersorEventArgsBase.SersorIRStatus)
        MyBase.New(iDeviceID, iSensorID)
        Status = iStatus
    End Sub
#End Region

End Class
End Namespace
