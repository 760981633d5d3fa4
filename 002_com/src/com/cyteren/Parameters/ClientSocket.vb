Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Store the client socket where the client is already login.
    ''' </summary>
    Public Class ClientSocket

#Region "Property"
#Region "Sender"
        ''' <summary>
        ''' The wrapped GNetTCPClient; every property below reads it at call time, so the values are
        ''' live rather than a snapshot taken when this object was made.
        ''' </summary>
        Private Sender As GNetTCPClient
#End Region
#Region "Address"
        ''' <summary>
        ''' Get the Connected Address
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Address() As String
            Get
                ' Passes ConnectTo straight through; with a Nothing sender, this property and
                ' every other one throws NullReferenceException.
                Return Sender.ConnectTo
            End Get
        End Property
#End Region
#Region "IsConnected"
        ''' <summary>
        ''' Get the Connected Status
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return Sender.IsConnected
            End Get
        End Property
#End Region
#Region "Timeout"
        ''' <summary>
        ''' Get the timeout
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Timeout() As Integer
            Get
                ' Read-only here; the timeout can be changed only on the wrapped client, never
                ' through this class.
                Return Sender.GNetTimeout
            End Get
        End Property
#End Region
#Region "IsBusy"
        ''' <summary>
        ''' Get the Busy Status
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IsBusy() As Boolean
            Get
                Return Sender.IsBusy
            End Get
        End Property
#End Region
#End Region

#Region "Constructor"
        ''' <param name="sender">Store the client socket</param>
        Friend Sub New(ByVal sender As GNetTCPClient)
            ' Friend, so only this library creates instances; no null check is made on the sender,
            ' which leaves the properties above to fail when they are first read.
            Me.Sender = sender
        End Sub
#End Region
    End Class
End Namespace
