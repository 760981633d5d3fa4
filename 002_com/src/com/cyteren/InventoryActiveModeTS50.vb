Namespace com.cyteren
    Friend Class InventoryActiveModeTS50

        ''' <summary>
        ''' Codes 2 and 3 are not defined for this model, so CheckIsValid rejects them.
        ''' </summary>
        Friend Enum ActiveMode As Byte
            READ = &H0
            COMMAND = &H1
            TAG_ANALYSIS = &H4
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
        ''' Any undefined byte, for example &amp;H02 or an erased &amp;HFF, is read as READ
        ''' (&amp;H0).
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &H0
            End If
            Return value
        End Function

        ''' <summary>
        ''' And &amp;HFF on a Byte changes nothing, so the value is written as given. Call
        ''' CheckIsValid first.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal ActiveMode As Byte) As Byte
            Return (ActiveMode And &HFF)
        End Function

    End Class
End Namespace
