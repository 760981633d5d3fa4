Namespace com.cyteren
    Friend Class InventoryActiveModeTS100Series
        ''' <summary>
        ''' The values 2, 3, 5 and 6 are not members, so they are rejected on check and read back as
        ''' READ.
        ''' </summary>
        Friend Enum ActiveMode As Byte
            READ = &H0
            COMMAND = &H1
            TAG_ANALYSIS = &H4
            CUSTOMIZED_READ = &H7
            DEACTIVATE = &H8
            REACTIVATE = &H9
        End Enum

        ''' <summary>
        ''' Valid only for a member value: &amp;H00, &amp;H01, &amp;H04, &amp;H07, &amp;H08 or
        ''' &amp;H09.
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
        ''' Any other stored byte reads as &amp;H00 (READ); for example &amp;H05 becomes &amp;H00
        ''' while &amp;H07 stays CUSTOMIZED_READ.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As Byte
            If Not CheckIsValid(value).Valid Then
                value = &H0
            End If

            Return value
        End Function

        Friend Shared Function ValueToByte(ByVal ActiveMode As Byte) As Byte
            Return ActiveMode And &HFF
        End Function
    End Class
End Namespace
