Namespace com.cyteren.Parameters.UR0250

    ''' <summary>
    ''' IONumber and IOState.
    ''' </summary>
    Public Class IOEventArgs

#Region "Property"
#Region "IONumber"
        ''' <summary>
        ''' Set only by the Friend constructor and exposed read-only, so an instance keeps the pin
        ''' number it was created with for its whole life.
        ''' </summary>
        Private _ioNumber As IONumber
        ''' <summary>
        ''' Get IONumber.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IONumber() As IONumber
            Get
                Return _ioNumber
            End Get
        End Property
#End Region
#Region "IOState"
        Private _ioState As IOState
        ''' <summary>
        ''' Get the specific io state
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IOState() As IOState
            Get
                Return _ioState
            End Get
        End Property
#End Region
#End Region
        ''' <summary>
        ''' Friend, so only code inside this library creates these; it pairs a pin number with the
        ''' state passed in, and neither value changes afterwards.
        ''' </summary>
        Friend Sub New(ByVal ioNumber As IONumber, ByVal ioState As IOState)
            _ioNumber = ioNumber
            _ioState = ioState
        End Sub
    End Class
End Namespace
