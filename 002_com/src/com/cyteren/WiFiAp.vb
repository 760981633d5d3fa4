Namespace com.cyteren
    ''' <summary>
    ''' Immutable pair of an access point's SSID and signal strength, creatable only within this
    ''' assembly.
    ''' </summary>
    Public Structure WiFiAp

        Public ReadOnly Property SSID() As String
        Public ReadOnly Property RSSI() As Integer

        Friend Sub New(ByVal szSsid As String, ByVal iRssi As Integer)
            Me.SSID = szSsid
            Me.RSSI = iRssi
        End Sub

    End Structure
End Namespace
