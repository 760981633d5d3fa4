Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Declares no members, so its instances carry no state of their own.
    ''' </summary>
    Public Class DecodeSettingsBase

    End Class
End Namespace
