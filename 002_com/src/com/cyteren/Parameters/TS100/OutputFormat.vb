Namespace com.cyteren.Parameters.TS100
    ''' <summary>
    ''' Auto starts False and Stream starts as an empty set, so adding an interface twice keeps one
    ''' entry. KeyboardSimulation is not set here.
    ''' </summary>
    Public Class OutputInterfaces
        Public Property Auto As Boolean
        Public Property KeyboardSimulation As KeyboardSimulation
        Public Property Stream As HashSet(Of OutputInterface)

        Public Sub New()
            Auto = False
            Stream = New HashSet(Of OutputInterface)
        End Sub

    End Class

    ''' <summary>
    ''' The defaults are an empty prefix and suffix, a carriage-return delimiter, a comma between
    ''' fields and the GTIN-only format.
    ''' </summary>
    Public Class KeyboardFormat
        Public Property Prefix As String
        Public Property Suffix As String

        Public Property Delimiter As Delimiter
        Public Property FieldSeparator As String
        Public Property GTINFormat As GTINFormats

        Public Sub New()
            Prefix = ""
            Suffix = ""
            Delimiter = Delimiter.Cr
            FieldSeparator = ","
            GTINFormat = GTINFormats.GTINOnly
        End Sub

    End Class
End Namespace
