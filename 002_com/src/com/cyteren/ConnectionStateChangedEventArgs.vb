Namespace com.cyteren
    ''' <summary>
    ''' Carries only the new state. The Friend constructor means only this library can create one,
    ''' and the state cannot change afterwards.
    ''' </summary>
    Public Class ConnectionStateChangedEventArgs
        Inherits EventArgs

        Private _newState As Parameters.ConnectionStates

        Public ReadOnly Property NewState() As Parameters.ConnectionStates
            Get
                NewState = _newState
            End Get
        End Property

        Friend Sub New(newState As Parameters.ConnectionStates)
            _newState = newState
        End Sub

    End Class
End Namespace
