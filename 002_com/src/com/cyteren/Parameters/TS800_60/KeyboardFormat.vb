Namespace com.cyteren.Parameters.TS800_60
''' <summary>
''' Holds keyboard output text options, defaulting to empty prefix and suffix, a Cr delimiter, a
''' comma field separator and GTIN-only format.
''' </summary>
Public Class KeyboardFormat

    Public Property Prefix As String

    Public Property Suffix As String

    Public Property Delimiter As Delimiter

    Public Property FieldSeparator As String

    Public Property GTINFormat As GTINFormats

    Public Sub New()
        Me.Prefix = ""
        Me.Suffix = ""
        Me.Delimiter = TS800_60.Delimiter.Cr
        Me.FieldSeparator = ","
        Me.GTINFormat = GTINFormats.GTINOnly
    End Sub

End Class
End Namespace
