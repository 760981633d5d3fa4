Imports System.Net
Imports System.Text
Imports com.cyteren.Extensions

Namespace com.cyteren
Friend Class RemoteHostCommon
    Inherits AgentBase

#Region "Initiation"

    Friend Sub New(um800l As UM800L)
        MyBase.New(um800l)
    End Sub

    Friend Overrides Sub ClearMemory()

    End Sub

#End Region

#Region "Property - Friend"

    ''' <summary>
    ''' Packs the endpoint into device data item 16. Byte 0 holds the connect setting in bits 2–4,
    ''' bytes 1–2 hold the port high byte first, and bytes 3 onward hold the address text in the
    ''' system default encoding.
    ''' </summary>
    Friend Function SetRemoteHost(connectTimeout200Ms As Integer, ipEndpoint As IPEndPoint) As Boolean
        Dim result As Boolean = False
        If ipEndpoint IsNot Nothing Then
            Dim addressBytes As Byte() = System.Text.Encoding.[Default].GetBytes(ipEndpoint.Address.ToString())
            Dim bytes As Byte() = New Byte(addressBytes.Length - 1 + 3) {}
            Array.Copy(addressBytes, 0, bytes, 3, addressBytes.Length)
            ' CByte throws an OverflowException for values above 255; negative values fall back to
            ' setting 3; values from 8 to 255 are clamped to 7.
            Dim connectSetting As Byte = If(connectTimeout200Ms < 0, CByte(3), CByte(connectTimeout200Ms))
            If connectSetting > 7 Then
                connectSetting = 7
            ElseIf connectSetting < 0 Then
                connectSetting = 3
            End If
            ' Example: setting 3 and port 8080 give the bytes 0x0C, 0x1F, 0x90 before the address
            ' text.
            bytes(0) = (connectSetting << 2)
            bytes(1) = (ipEndpoint.Port >> 8) And &HFF
            bytes(2) = (ipEndpoint.Port) And &HFF
            result = _um800l.SetDeviceData(16, bytes)
        Else
            ' With no endpoint, Nothing is handed to SetDeviceData for item 16.
            Dim value As Byte() = Nothing
            result = _um800l.SetDeviceData(16, value)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reverses SetRemoteHost. It needs more than three bytes, ignores the connect setting in byte
    ''' 0, reads the port from bytes 1–2 and parses the rest as address text.
    ''' </summary>
    Friend Function GetRemoteHost() As IPEndPoint
        Dim result As IPEndPoint = Nothing
        Dim ipString As String = Nothing
        Dim address As IPAddress = Nothing
        Dim port As Integer = 0
        Dim data As UM800L.DeviceData = _um800l.GetDeviceData(16)
        If data IsNot Nothing AndAlso data.Datas IsNot Nothing Then
            If data.Datas.Length > 3 Then
                ipString = [Encoding].[Default].GetString(data.Datas, 3, data.Datas.Length - 3)
                ' If the text does not parse, no endpoint is built and Nothing is returned.
                If IPAddress.TryParse(ipString, address) Then
                    port = (CInt(data.Datas(1)) << 8) Or data.Datas(2)
                    result = New IPEndPoint(address, port)
                End If
            End If
        End If
        Return result
    End Function

#End Region

End Class
End Namespace
