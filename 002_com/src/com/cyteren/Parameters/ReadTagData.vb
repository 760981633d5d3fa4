Namespace com.cyteren.Parameters
    Public Class ReadTagData
        Public Sub New()
            ' Starts as Fail, so an instance that is never filled in reports failure; Data and
            ' InaccessibleRanges stay Nothing until assigned.
            Result = ReadTagResult.Fail
        End Sub
        ''' <summary>
        ''' Represents the result of read tag command.
        ''' </summary>
        Public Property Result As ReadTagResult
        ''' <summary>
        ''' The array of read data which read from specified the sector of tag.
        ''' </summary>
        Public Property Data As Byte()
        ''' <summary>
        ''' Represents the locked word ranges of tag.
        ''' </summary>
        Public Property InaccessibleRanges As List(Of WordRange)


    End Class
End Namespace
