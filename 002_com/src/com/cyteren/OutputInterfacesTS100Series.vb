Namespace com.cyteren
    Friend Class OutputInterfacesTS100Series

        ''' <summary>
        ''' Stream flags sit in bits 3..6 of the stored byte and can be combined.
        ''' </summary>
        Friend Enum OutputInterface As Byte
            HIDnVCOM = &H8
            BLE = &H10
            TCP_Client = &H20
            TCP_Server = &H40
        End Enum

        ''' <summary>
        ''' Simulation modes sit in bits 2..0 and form a single value, not flags.
        ''' </summary>
        Friend Enum KeyboardSimulation As Byte
            Disable = &H0
            HID = &H3
            BLE = &H5
        End Enum

        ''' <summary>
        ''' A Nothing stream is invalid. Otherwise each stream entry is checked against
        ''' OutputInterface, and the first entry that fails makes the result invalid; auto is not
        ''' checked.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal auto As Boolean, ByVal simulationMode As Byte, ByVal stream As HashSet(Of Byte)) As CheckValidResult
            Dim result As New CheckValidResult

            result.SetValid()

            If stream IsNot Nothing Then
                ' check if keyboard simulation is a defined value in current system.
                If System.Enum.IsDefined(GetType(KeyboardSimulation), simulationMode) Then
                    For Each item As Byte In stream
                        ' check if the data stream is a defined value in current system.
                        If Not System.Enum.IsDefined(GetType(OutputInterface), item) Then
                            result.SetInValid(String.Format("Keyboard Simulation ({0}) is not defined.", simulationMode))
                            Exit For
                        End If
                    Next
                Else
                    result.SetInValid(String.Format("Keyboard Simulation ({0}) is not defined.", simulationMode))
                End If
            Else
                result.SetInValid("OutputInterfaces.Stream can not be null.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' &amp;HFF means automatic: only auto is set to True, and simulationMode and stream keep
        ''' whatever the caller passed. Any other byte leaves auto as passed. For example &amp;H4B
        ''' gives simulationMode 3 (HID) and stream {&amp;H08, &amp;H40}, which is HIDnVCOM and
        ''' TCP_Server; bit 7 is ignored.
        ''' </summary>
        Friend Shared Sub ByteToValue(ByVal eepromByte As Byte, ByRef auto As Boolean, ByRef simulationMode As Byte, ByRef stream As HashSet(Of Byte))
            If eepromByte = &HFF Then
                auto = True
            Else
                ' keyboard simulation value is located at b2~b0.
                ' reset other bits.
                simulationMode = eepromByte And Not &HF8
                stream = New HashSet(Of Byte)

                ' bits b6~b3 represent which stream is enabled.
                For i As Int32 = 3 To 6
                    If (CByte((eepromByte >> (i And 7)) And &H1)) <> &H0 Then
                        stream.Add(&H1 << i)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' With auto set, the result is &amp;HFF whatever the other arguments are. Otherwise the
        ''' stream flags and the mode are ORed, so {&amp;H08, &amp;H40} with mode 3 gives &amp;H4B,
        ''' the reverse of the ByteToValue example. A Nothing stream throws when auto is False.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal auto As Boolean, ByVal simulationMode As Byte, ByVal stream As HashSet(Of Byte)) As Byte
            Dim valueByte As Byte = &H0

            If auto Then
                valueByte = &HFF
            Else
                For Each item As OutputInterface In stream
                    valueByte = valueByte Or item
                Next

                ' keyboard simulation value is located at b2~b0.
                valueByte = valueByte Or simulationMode
            End If

            Return valueByte
        End Function

    End Class
End Namespace
