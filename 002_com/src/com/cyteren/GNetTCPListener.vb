Namespace com.cyteren
<DebuggerNonUserCode()>
Friend Class GNetTCPListener
    Inherits NetTCPListener


#Region "EventHandlers"

    Public Event OnGNetPlusEvent As GNetTCPClient.OnGNetPlusEventHandler
    Public Event OnGNetEvent As GNetTCPClient.OnGNetEventHandler

#End Region 'EventHandlers

#Region "Private Fields"

    ''' <summary>
    ''' A single delegate per listener, shared by every attached client, so all clients' GNet Plus
    ''' events funnel into the one forwarding method below.
    ''' </summary>
    Private m_oOnGNetPlusEventHandler As GNetTCPClient.OnGNetPlusEventHandler = AddressOf GNetTCPClient_OnGNetPlusEvent

    Private m_oOnGNetEventHandler As GNetTCPClient.OnGNetEventHandler = AddressOf GNetTCPClient_OnGNetEventHandler
#End Region

#Region "Methods"


#Region "TCP Client Events"

    Private Sub GNetTCPClient_OnGNetPlusEvent(ByVal sender As Object, ByVal e As GNetTCPClient.GNetPlusEventArgs)
        ' The sender is the originating client, passed on unchanged, so subscribers can tell which
        ' connection raised the event.
        RaiseEvent OnGNetPlusEvent(sender, e)
    End Sub

    Private Sub GNetTCPClient_OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As System.String)
        RaiseEvent OnGNetEvent(sender, szEvent)
    End Sub

#End Region 'TCP Client Events

    ''' <summary>
    ''' Returning a GNetTCPClient here means clients made by this listener pass the type check in
    ''' AttachEvent and get their protocol events forwarded.
    ''' </summary>
    Protected Overrides Function NewTCPClient() As NetTCPClient
        Dim dev As New GNetTCPClient()
        Return dev
    End Function

    Protected Overrides Sub AttachEvent(ByVal oClient As NetTCPClient)
        ' Base wiring runs first; clients of any other type keep only that base wiring.
        MyBase.AttachEvent(oClient)
        If Not oClient Is Nothing Then
            If TypeOf oClient Is GNetTCPClient Then
                With DirectCast(oClient, GNetTCPClient)
                    AddHandler .OnGNetPlusEvent, m_oOnGNetPlusEventHandler
                    AddHandler .OnGNetEvent, m_oOnGNetEventHandler
                End With
            End If
        End If
    End Sub

#End Region 'Methods

#Region "Properties"
    ''' <summary>
    ''' Get the Tcp Socket
    ''' </summary>
    ''' <param name="Index">Identify the index of socket</param>
    ''' <value>Not used</value>
    ''' <returns>Socket</returns>
    Public ReadOnly Property Client(ByVal Index As Integer) As GNetTCPClient
        Get
            Dim ret As GNetTCPClient = Nothing
            Try
                ' Any exception from the index lookup or the cast is reported through FireOnError
                ' instead of being thrown, so callers get Nothing.
                ret = DirectCast(Me.m_oTcpClientList(Index), GNetTCPClient)
            Catch ex As Exception
                FireOnError("MyTCPListener.Client()", ex)
            End Try
            Return ret
        End Get
    End Property
#End Region

End Class
End Namespace
