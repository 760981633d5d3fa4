Namespace com.cyteren
    Friend Class InventoryActiveModeTS800
        Friend Enum ActiveMode As Byte
            READ = &H0
            COMMAND = &H1
        End Enum

        ''' <summary>
        ''' Valid only for &amp;H00 (READ) or &amp;H01 (COMMAND).
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal ActiveMode As Byte) As CheckValidResult
            Dim result As New CheckValidResult

            ' check if value has any value that is not currently definded.
            ' then the value is not valid.
            If System.Enum.IsDefined(GetType(ActiveMode), ActiveMode) Then
                result = CheckValidResult.IsValidObject
            Else
                result.SetInValid(String.Format("Inventory Active Mode ({0}) is not defined.", ActiveMode))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Any other stored byte reads as &amp;H00, so an unknown value falls back to READ; for
        ''' example &amp;H04 becomes &amp;H00.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &H0
            End If

            Return value
        End Function

        ''' <summary>
        ''' The And &amp;HFF does not change a Byte, so the mode is written as given.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal ActiveMode As Byte) As Byte
            Return ActiveMode And &HFF
        End Function
    End Class
End Namespace
