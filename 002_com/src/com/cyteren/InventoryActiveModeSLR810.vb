Namespace com.cyteren
    Friend Class InventoryActiveModeSLR810

        ''' <summary>
        ''' Only READ and COMMAND are defined for this model.
        ''' </summary>
        Friend Enum ActiveMode As Byte
            READ = &H0
            COMMAND = &H1
        End Enum

        Friend Shared Function CheckIsValid(ByVal ActiveMode As Byte) As CheckValidResult
            Dim valid As New CheckValidResult
            If [Enum].IsDefined(GetType(ActiveMode), ActiveMode) Then
                valid = CheckValidResult.IsValidObject
            Else
                valid.SetInValid(String.Format("Inventory Active Mode ({0}) is not defined.", ActiveMode))
            End If
            Return valid
        End Function

        ''' <summary>
        ''' Every other byte, for example &amp;H04 or &amp;HFF, reads as READ (&amp;H0).
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &H0
            End If
            Return value
        End Function

        ''' <summary>
        ''' And &amp;HFF does not alter a Byte, so the mode is written as given; validate first.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal ActiveMode As Byte) As Byte
            Return (ActiveMode And &HFF)
        End Function

    End Class
End Namespace
