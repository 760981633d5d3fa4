Namespace com.cyteren
Public Module SdkOption

    ''' <summary>
    ''' Defaults to "USB" until a non-empty value is assigned.
    ''' </summary>
    Private _UsbDevicePrefix As String = "USB"
    ''' <summary>
    ''' Sets the prefix that will be used among USB devices addresses
    ''' </summary>
    Public Property UsbDevicePrefix As String
        Get
            Return _UsbDevicePrefix
        End Get
        Set(value As String)
            ' Nothing or empty assignments are ignored, so the prefix never becomes empty; for
            ' example, setting "" keeps the previous value.
            If Not String.IsNullOrEmpty(value) Then
                _UsbDevicePrefix = value
            End If
        End Set
    End Property

End Module
End Namespace
