Namespace com.cyteren
    Friend Class InventoryActiveModeTS100A
        ''' <summary>
        ''' These are the TS50 modes plus codes 5 to 9. Codes 2 and 3 remain undefined.
        ''' </summary>
        Friend Enum ActiveMode As Byte
            READ = &H0
            COMMAND = &H1
            TAG_ANALYSIS = &H4
            VERIFY = &H5
            ENCODE = &H6
            CUSTOMIZED_READ = &H7
            DEACTIVATE = &H8
            REACTIVATE = &H9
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
        ''' Undefined bytes such as &amp;H03 or &amp;HFF fall back to READ (&amp;H0), so a read
        ''' always yields a listed mode.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &H0
            End If
            Return value
        End Function

        ''' <summary>
        ''' No range check happens here; the byte is written unchanged, so CheckIsValid must be
        ''' called before writing.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal ActiveMode As Byte) As Byte
            Return (ActiveMode And &HFF)
        End Function

    End Class
End Namespace
