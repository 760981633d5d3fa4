Namespace com.cyteren.Parameters.TS800_60
''' <summary>
''' Carries which I/O line changed and its new state, both fixed at construction inside the library
''' and exposed read-only.
''' </summary>
Public Class IOEventArgs
    Private _ioNumber As IONumber
    Private _ioState As IOState

    Friend Sub New(ioNumber As IONumber, ioState As IOState)
        _ioNumber = ioNumber
        _ioState = ioState
    End Sub
    Public ReadOnly Property IONumber() As IONumber
        Get
            Return _ioNumber
        End Get
    End Property

    Public ReadOnly Property IOState() As IOState
        Get
            Return _ioState
        End Get
    End Property
End Class
End Namespace
