' Builds an exception report from the message, module, throwing method and full text, always
' prints it to debug output, and shows a critical message box only when the global flag is set.
Namespace CYTEREN.UHF
Friend Module modDebug

    ''' <summary>
    ''' Off by default, so reports reach only the debug output until code sets it True.
    ''' </summary>
    Public g_bIsShowMsgDisplayException As Boolean = False

    Public Sub DisplayException(moduleName As String, e As Exception)
        Dim strMessage As String = "Exception: " & e.Message & vbNewLine & _
                               "Module: " & moduleName & vbNewLine & _
                                "Method: " & e.TargetSite.Name & vbNewLine & _
                               "Description: " & e.ToString()
        Dim strCaption As String = "Unexpected Exception"
        If g_bIsShowMsgDisplayException Then
            MsgBox(strMessage, MsgBoxStyle.Critical, strCaption)
        End If

        Debug.Print(strMessage)
    End Sub

End Module
End Namespace
