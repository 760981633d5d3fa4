' Event arguments that carry a device ID and source ID from the base class, plus Mask and Status
' integers that are set once in the constructor and never change.
Namespace CYTEREN.UHF
<System.Diagnostics.DebuggerNonUserCodeAttribute(), System.Diagnostics.DebuggerDisplayAttribute("DeviceID: {DeviceID}, SourceID: {SourceID}, Mask: {Mask}, Status: {Status}")>
Public Class GPIOStatusChangedArgs
    Inherits DeviceEventArgsBase

    Public ReadOnly Mask As Integer
    Public ReadOnly Status As Integer

    Public Sub New(ByVal iDeviceID As Integer, ByVal iSourceID As DeviceSourceIDConstants, ByVal iMask As Integer, ByVal iStatus As Integer)
        MyBase.New(iDeviceID, iSourceID)
        Mask = iMask
        Status = iStatus
    End Sub
End Class
End Namespace
