Imports System.Diagnostics
Imports System.IO
Imports System.Threading

''' <summary>
''' A fake serial line for tests: two pseudo-terminals joined by socat, with the symlink COM(n) in
''' the working directory (which Mono's SerialPort opens for the name "COM(n)") and DEV(n) for the
''' fake device, whose end is open here as Device. Needs socat, and LD_PRELOAD set to stubs/serial's
''' shim (run-tests.sh sets it). These tests use COM20-COM29 and COM37-COM39.
''' </summary>
Public NotInheritable Class Pty
    Implements IDisposable

    Private ReadOnly _socat As Process
    Private ReadOnly _dev As String

    Public ReadOnly PortName As String
    Public ReadOnly Device As FileStream

    Public Sub New(ByVal n As Integer)
        PortName = "COM" & n
        _dev = Path.Combine(Environment.CurrentDirectory, "DEV" & n)
        _socat = Process.Start(New ProcessStartInfo("socat", "pty,link=" & PortName & ",raw,echo=0 pty,link=DEV" & n & ",raw,echo=0") With {.UseShellExecute = False})
        For i As Integer = 0 To 99
            If File.Exists(PortName) AndAlso File.Exists(_dev) Then Exit For
            Thread.Sleep(50)
        Next
        Device = New FileStream(_dev, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
    End Sub

    ''' <summary>Ends socat: the line is gone, as when the reader's cable is pulled.</summary>
    Public Sub Cut()
        Try
            _socat.Kill()
            _socat.WaitForExit(2000)
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cut()
        Try
            Device.Dispose()
        Catch ex As IOException
        End Try
        File.Delete(PortName)
        File.Delete(_dev)
    End Sub
End Class
