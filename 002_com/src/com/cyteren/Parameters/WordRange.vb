Namespace com.cyteren.Parameters
    ''' <summary>
    ''' Holds a word-addressed span: StartWordAddress is where it begins and WordLength how many
    ''' words it covers; neither value is checked.
    ''' </summary>
    Public Class WordRange
        Public Property StartWordAddress As Integer
        Public Property WordLength As Integer
        Public Sub New(startWordAddress As Integer, wordLength As Integer)
            Me.StartWordAddress = startWordAddress
            Me.WordLength = wordLength
        End Sub
    End Class
End Namespace
