Namespace com.cyteren

    Friend Class OutputInterfacesTS800

        ''' <summary>
        ''' Only these two codes pass validation. Any other byte is treated as Default.
        ''' </summary>
        Friend Enum OutputInterface As Byte
            TCP_Server = &H4
            [Default] = &HFF
        End Enum

        Friend Shared Function CheckIsValid(ByVal value As Byte) As CheckValidResult

            Dim valid As New CheckValidResult
            ' Both branches below overwrite this initial state, so the result depends only on the
            ' enum check.
            valid.SetValid()
            If [Enum].IsDefined(GetType(OutputInterface), value) Then
                valid.SetValid()
            Else
                valid.SetInValid(String.Format("Output Interface ({0}) is not defined.", value))
            End If
            Return valid

        End Function
        ''' <summary>
        ''' Any other stored byte, for example &amp;H03, reads as Default (&amp;HFF), so reads
        ''' always yield one of the two enum values.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte

            If Not CheckIsValid(eepromByte).Valid Then
                eepromByte = OutputInterface.Default
            End If

            Return eepromByte

        End Function

        ''' <summary>
        ''' Written unchanged; validation is left to CheckIsValid.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal value As Byte) As Byte
            Return value
        End Function

    End Class

End Namespace
