Imports System.IO

Namespace com.cyteren
    Public Class ErrorLog
        Public Shared Property Enabled As Boolean = True

        ''' <summary>
        ''' Appends one timestamped line to Error_Log.txt in the current working directory when
        ''' Enabled is True. Any failure to open or write the file is swallowed.
        ''' </summary>
        Friend Shared Sub WriteLine(ByVal message As String)
            If (Enabled) Then
                Try
                    Using writter As StreamWriter = New StreamWriter("Error_Log.txt", True)
                        Dim timestamp = DateTime.Now
                        writter.WriteLine(String.Format("{0}: {1}", timestamp.ToString("yyyy-MM-dd HH:mm:ss.fff"), message))
                    End Using
                Catch
                End Try
            End If
        End Sub
    End Class

End Namespace
