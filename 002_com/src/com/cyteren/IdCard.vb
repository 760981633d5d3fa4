Namespace com.cyteren
    ''' <summary>
    ''' Holds two plain strings, both Nothing until they are set.
    ''' </summary>
    Public Class IdCard
        Public Property Id As String
        Public Property Name As String
    End Class
End Namespace
