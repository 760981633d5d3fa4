Namespace com.cyteren
''' <summary>
''' Event data for a sensor reporting a numeric reading, such as an analog or laser-ranging value,
''' adding the new integer to the base identifiers.
''' </summary>
<DebuggerNonUserCode, DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Value: {Value}")> _
Friend Class SersorValueChangedArgs
    Inherits SersorEventArgsBase

#Region "Property"
    Public ReadOnly Value As Integer
#End Region

#Region "Main"
    Public Sub New(iDeviceID As Integer, iSensorID As SensorIDConstants, iValue As Integer)
        MyBase.New(iDeviceID, iSensorID)
        Value = iValue
    End Sub
#End Region

End Class
End Namespace
