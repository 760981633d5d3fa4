Namespace com.cyteren
    Friend Class BuzzerOperationModeTS100Series
        Friend Enum BuzzerOperationMode As Byte
            OFF = &H0
            [ONCE] = &H7F
            [REPEAT] = &HFF
        End Enum

        ''' <summary>
        ''' Valid only for &amp;H00, &amp;H7F or &amp;HFF; the message carries the rejected number.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal operationMode As Byte) As CheckValidResult
            Dim result As New CheckValidResult

            ' check if value has any value that is not currently definded.
            ' then the value is not valid.
            If System.Enum.IsDefined(GetType(BuzzerOperationMode), operationMode) Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid(String.Format("Buzzer Operation Mode ({0}) is not defined.", operationMode))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Any other byte reads as &amp;HFF (REPEAT); for example &amp;H01 becomes &amp;HFF while
        ''' &amp;H7F stays ONCE.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &HFF
            End If

            Return value
        End Function

        ''' <summary>
        ''' The And &amp;HFF leaves a Byte unchanged, so the mode is written as given.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal operationMode As Byte) As Byte
            Return operationMode And &HFF
        End Function

    End Class
End Namespace
