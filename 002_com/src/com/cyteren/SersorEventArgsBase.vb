Namespace com.cyteren
''' <summary>
''' Shared part of every sensor event: the device number and sensor type, set once by the
''' constructor and never changed after.
''' </summary>
<DebuggerNonUserCode, DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}")> _
Friend Class SersorEventArgsBase
    Inherits EventArgs

#Region "Sub-class"

    Public Enum SensorIDConstants
        IR = 0
        AnalogIR = 1
        LaserRanging = 2
    End Enum

    ''' <summary>
    ''' Infrared cover state; Uncover is 0, so it is also the default of an unset value.
    ''' </summary>
    Public Enum SersorIRStatus
        Uncover = 0
        Cover = 1
    End Enum

#End Region

#Region "Property"

    Public ReadOnly DeviceID As Integer
    Public ReadOnly SensorID As SensorIDConstants

#End Region

#Region "Main"
    Public Sub New(iDeviceID As Integer, iSensorID As SensorIDConstants)
        DeviceID = iDeviceID
        SensorID = iSensorID
    End Sub
#End Region

End Class
End Namespace
