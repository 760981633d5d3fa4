Namespace com.cyteren
    ''' <summary>
    ''' OutputInterface values are the bytes stored for the UR0250 output interface. &amp;HFF
    ''' (Default) is also the value an undefined byte reads as.
    ''' </summary>
    Friend Class OutputInterfacesUR0250
        Friend Enum OutputInterface As Byte
            Keyboard = &H3
            TCP_Server = &H4
            BleKeyboard = &H5
            [Default] = &HFF
        End Enum

        ''' <summary>
        ''' Valid only for a byte that equals an OutputInterface member (&amp;H3, &amp;H4, &amp;H5
        ''' or &amp;HFF). Any other byte gives an invalid result whose message carries the number.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal value As Byte) As CheckValidResult
            Dim result As New CheckValidResult

            result.SetValid()

            If System.Enum.IsDefined(GetType(OutputInterface), value) Then
                result.SetValid()
            Else
                result.SetInValid(String.Format("Output Interface ({0}) is not defined.", value))
            End If

            Return result
        End Function

        ''' <summary>
        ''' A stored byte that fails CheckIsValid reads as &amp;HFF, so callers always get a defined
        ''' interface; for example &amp;H07 becomes &amp;HFF while &amp;H04 passes through.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As Byte
            If Not CheckIsValid(eepromByte).Valid Then
                eepromByte = &HFF
            End If

            Return eepromByte
        End Function

        Friend Shared Function ValueToByte(ByVal value As Byte) As Byte
            Return value
        End Function
    End Class
End Namespace
