Namespace com.cyteren.Parameters
    ''' <summary>
    ''' A read-only view over a TagInfo. Each property reads the wrapped object on every call, so
    ''' nothing is cached.
    ''' </summary>
    Public Class TagInformationFormat
        Private _tagInfo As TagInfo


        Public ReadOnly Property EpcHex() As String
            Get
                ' Drops the first four characters that PcEpcHex keeps; for example, "ABCD1234"
                ' gives "1234".
                EpcHex = Mid(_tagInfo.EPCHex, 5)
            End Get
        End Property

        Public ReadOnly Property TidHex() As String
            Get
                TidHex = _tagInfo.TIDHex
            End Get
        End Property

        Public ReadOnly Property PcEpcHex() As String
            Get
                PcEpcHex = _tagInfo.EPCHex
            End Get
        End Property

        Public ReadOnly Property Rssi() As Integer
            Get
                Rssi = _tagInfo.RSSI
            End Get
        End Property

        Public ReadOnly Property DeviceID() As String
            Get
                DeviceID = _tagInfo.DeviceID
            End Get
        End Property

        Public ReadOnly Property UserBankHex() As String
            Get
                ' Returns Nothing when the tag carries no Data.
                If _tagInfo.Data IsNot Nothing Then
                    UserBankHex = _tagInfo.Data.Hex
                Else
                    UserBankHex = Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Antenna() As Integer
            Get
                ' Reports the antenna value whether or not the tag carries Data.
                If _tagInfo.Data IsNot Nothing Then
                    Antenna = _tagInfo.Antenna
                Else
                    Antenna = _tagInfo.Antenna
                End If
            End Get
        End Property

        Friend Sub New(tagInfo As TagInfo)
            _tagInfo = tagInfo
        End Sub
    End Class
End Namespace
