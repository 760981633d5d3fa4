Namespace com.cyteren.Parameters.TS50
    ''' <summary>
    ''' Defines key board format of a tag data
    ''' </summary>
    Public Class KeyboardFormat
        ''' <summary>
        ''' Defaults are no prefix or suffix, a Cr line ending and comma-separated fields, so a new
        ''' instance works unchanged.
        ''' </summary>
        Property Prefix As String = ""
        Property Suffix As String = ""
        Property Delimiter As Delimiter = TS50.Delimiter.Cr
        Property FieldSeparator As String = ","
    End Class
End Namespace
