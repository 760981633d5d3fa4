Imports System.Collections.Generic
Imports System.Threading
Imports System.Windows.Forms
Imports CYTEREN.UHF

''' <summary>
''' Builds a UHF, as NR800 does, on a thread that runs a message loop: the SDK delivers its events
''' through a hidden window, so they fire on the thread that built it while that thread pumps
''' messages. Calls are made from the test thread, as NR800 makes them from its own thread. The
''' events are recorded in Events as text, e.g. "Connected COM20" or "Tag E200...".
''' </summary>
Public NotInheritable Class UhfHost
    Implements IDisposable

    Public Reader As UHF
    Public ReadOnly Events As New List(Of String)
    Private ReadOnly _ready As New ManualResetEvent(False)
    Private _stop As Boolean

    Public Sub New()
        Dim messageLoop As New Thread(AddressOf Pump) With {.IsBackground = True}
        messageLoop.SetApartmentState(ApartmentState.STA)
        messageLoop.Start()
        _ready.WaitOne(10000)
    End Sub

    Private Sub Pump()
        Reader = New UHF(UHF.OperationMode.API, UHF.ConnectionMedia.Serial)
        AddHandler Reader.OnPortStateChanged, Sub(sender, portName, state) Record(state.ToString() & " " & portName)
        AddHandler Reader.OnTagPresented, Sub(sender, info) Record("Tag " & info.EpcHex)
        _ready.Set()
        Do Until _stop
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
    End Sub

    Private Sub Record(ByVal text As String)
        SyncLock Events
            Events.Add(text)
        End SyncLock
    End Sub

    Public Function Count(ByVal text As String) As Integer
        SyncLock Events
            Return Events.FindAll(Function(e) e = text).Count
        End SyncLock
    End Function

    ''' <summary>Waits up to 5 s for the event text to be recorded.</summary>
    Public Function WaitFor(ByVal text As String) As Boolean
        For waited As Integer = 0 To 5000 Step 20
            If Count(text) > 0 Then Return True
            Thread.Sleep(20)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Reader.IsConnected Then Reader.Disconnect()
        Finally
            _stop = True
        End Try
    End Sub
End Class
