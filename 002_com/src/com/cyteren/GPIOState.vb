Namespace com.cyteren
    Partial Friend Class IoStateTS800Series
        Inherits AgentBase

        Friend Class GPIOState

            Sub New()
            End Sub

            ''' <summary>
            ''' GetIOState fills Outputs with pins 0, 1 and 2 in that order and Inputs with input
            ''' pin 0.
            ''' </summary>
            Friend Property Inputs As New List(Of Parameters.IOState)
            Friend Property Outputs As New List(Of Parameters.IOState)

        End Class

    End Class
End Namespace
