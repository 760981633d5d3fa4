Namespace com.cyteren
    Friend Class InventoryActiveModeSR5

        ''' <summary>
        ''' Only READ and COMMAND are valid for this model.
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
        ''' Any other byte falls back to READ. For example, &amp;H04, which is valid for TS50, reads
        ''' here as &amp;H0.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &H0
            End If
            Return value
        End Function

        ''' <summary>
        ''' And &amp;HFF leaves a Byte unchanged, so the mode is written as given; check it first.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal ActiveMode As Byte) As Byte
            Return (ActiveMode And &HFF)
        End Function

    End Class
End Namespace
