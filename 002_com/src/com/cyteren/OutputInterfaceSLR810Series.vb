Namespace com.cyteren

    Friend Class OutputInterfaceSLR810Series

        ''' <summary>
        ''' Only these two codes are accepted; &amp;HFF means Hid.
        ''' </summary>
        Friend Enum OutputInterface As Byte
            HidAndKeyboard = 3
            Hid = &HFF
        End Enum

        Friend Shared Function CheckIsValid(ByVal value As Byte) As CheckValidResult

            Dim valid As New CheckValidResult
            ' Both branches below overwrite this state, so the result depends only on the enum
            ' check.
            valid.SetValid()
            If [Enum].IsDefined(GetType(OutputInterface), value) Then
                valid.SetValid()
            Else
                valid.SetInValid(String.Format("Output Interface ({0}) is not defined.", value))
            End If
            Return valid

        End Function
        ''' <summary>
        ''' An undefined byte, for example &amp;H00, falls back to HidAndKeyboard (3), unlike the
        ''' TS800 class, which falls back to &amp;HFF.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte

            If Not CheckIsValid(eepromByte).Valid Then
                eepromByte = OutputInterface.HidAndKeyboard
            End If

            Return eepromByte

        End Function

        ''' <summary>
        ''' Written unchanged; CheckIsValid is separate.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal value As Byte) As Byte
            Return value
        End Function

    End Class

End Namespace
