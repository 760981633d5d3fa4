' Event-argument classes carry sensor readings from a device: a shared base records which device
' and which sensor, and two subclasses add either a covered/uncovered status or an integer value.
Namespace CYTEREN.UHF
    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}")> _
    Public Class SersorEventArgsBase
        Inherits EventArgs

        ''' <summary>
        ''' Explicit integer values fix each sensor kind's number, so casts to and from Integer map
        ''' the same way.
        ''' </summary>
        Public Enum SensorIDConstants
            IR = 0I
            AnalogIR = 1I
            LaserRanging = 2I
        End Enum

        Public Enum SersorIRStatus
            Uncover = 0I
            Cover = 1I
        End Enum

        ''' <summary>
        ''' Neither argument is validated, so any device number, or any Integer cast to the enum, is
        ''' stored as given.
        ''' </summary>
        Public Sub New(ByVal iDeviceID As Integer, ByVal iSensorID As SensorIDConstants)
            Me.DeviceID = iDeviceID
            Me.SensorID = iSensorID
        End Sub

        ''' <summary>
        ''' ReadOnly fields can only be set in a constructor, so an instance cannot change after it
        ''' is raised.
        ''' </summary>
        Public ReadOnly DeviceID As Integer
        Public ReadOnly SensorID As SensorIDConstants
    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Status: {Status}")> _
    Public Class SersorStatusChangedArgs
        Inherits SersorEventArgsBase

        Public Sub New(ByVal iDeviceID As Integer, ByVal iSensorID As SensorIDConstants, ByVal iStatus As SersorIRStatus)
            MyBase.New(iDeviceID, iSensorID)
            Me.Status = iStatus
        End Sub

        Public ReadOnly Status As SersorIRStatus
    End Class

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.Diagnostics.DebuggerDisplay("DeviceID: {DeviceID}, SensorID: {SensorID}, Value: {Value}")> _
    Public Class SersorValueChangedArgs
        Inherits SersorEventArgsBase
        Public Sub New(ByVal iDeviceID As Integer, ByVal iSensorID As SensorIDConstants, ByVal iValue As Integer)
            MyBase.New(iDeviceID, iSensorID)
            ' The reading is stored as a raw Integer with no range check.
            Me.Value = iValue
        End Sub

        Public ReadOnly Value As Integer

    End Class

End Namespace
