Namespace com.cyteren
    Friend Class BuzzerOperationModeTS800
        ''' <summary>
        ''' Only these two stored bytes are members; nothing between &amp;H00 and &amp;HFF is
        ''' defined.
        ''' </summary>
        Friend Enum BuzzerOperationMode As Byte
            OFF = &H0
            [On] = &HFF
        End Enum

        ''' <summary>
        ''' Valid only for &amp;H00 (OFF) or &amp;HFF (On); the message carries any rejected number.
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
        ''' Any byte other than &amp;H00 and &amp;HFF reads as &amp;HFF, so an unexpected stored
        ''' value shows as buzzer on; for example &amp;H7F becomes &amp;HFF.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &HFF
            End If

            Return value
        End Function

        Friend Shared Function ValueToByte(ByVal operationMode As Byte) As Byte
            Return operationMode
        End Function
    End Class
End Namespace
