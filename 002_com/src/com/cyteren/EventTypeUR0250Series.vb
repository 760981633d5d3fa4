Imports com.cyteren.Extensions.ByteExtension
Namespace com.cyteren
    Friend Class EventTypeUR0250Series

        ''' <summary>
        ''' The only combination rejected is a raw-data event that outputs User Bank while the
        ''' interface is Keyboard or BLE Keyboard. Every other event, including Nothing, passes.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal eventType As BaseEvent, ByVal outputInterface As Parameters.UR0250.OutputInterface) As CheckValidResult
            If TypeOf eventType Is Parameters.UR0250.TagMainRawDataEvent Then
                Dim teRawData As Parameters.UR0250.TagMainRawDataEvent = eventType
                If teRawData.OutputUserBank Then
                    If outputInterface = Parameters.UR0250.OutputInterface.BleKeyboard OrElse outputInterface = Parameters.UR0250.OutputInterface.Keyboard Then
                        Return New CheckValidResult(False, "UR0250 can not output inventoried tag User Bank data when output interface is set to Keyboard or BLE Keyboard.")
                    End If
                End If
            End If
            Return CheckValidResult.IsValidObject
        End Function


        ''' <summary>
        ''' Bit 7 selects the layout. When it is clear, the byte is keyboard data: bits 0 and 1 hold
        ''' the text option and a set bit 2 adds TID. When it is set, the byte is raw data with
        ''' active-low flags: a cleared bit 5 enables the removal event, bit 0 enables TID and bit 1
        ''' enables User Bank. Example: &amp;HDC has bit 7 set and bits 5, 1 and 0 clear, so all
        ''' three options are on.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As BaseEvent

            Dim valid As BaseEvent = Nothing

            ' check data type
            If (value And &H80) = 0 Then

                ' keyboard
                Dim TextOutputOptions As Parameters.UR0250.TextOutputOptions = value And &H3
                Dim OutputTID As Boolean = (GetBit(value, 2) = 1)

                valid = New Parameters.UR0250.TagMainKeyboardData(TextOutputOptions, OutputTID)

            Else

                ' raw
                Dim OutputTagRemovalEvent As Boolean = (GetBit(value, 5) = 0)
                Dim OutputTID As Boolean = (GetBit(value, 0) = 0)
                Dim OutputUserBank As Boolean = (GetBit(value, 1) = 0)

                valid = New Parameters.UR0250.TagMainRawDataEvent(OutputTagRemovalEvent, OutputTID, OutputUserBank)

            End If

            Return valid

        End Function

        ''' <summary>
        ''' Keyboard data starts from 0 and sets bits, which leaves bit 7 clear. Raw data starts
        ''' from &amp;HFF and clears bits, so bit 7 and the unused bits stay 1. Example: raw with
        ''' only TID gives &amp;HFE. An unknown type or Nothing gives &amp;HFF, which reads back as
        ''' raw with every option off.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal eventType As BaseEvent) As Byte

            Dim value As Byte = &HFF

            If TypeOf eventType Is Parameters.UR0250.TagMainKeyboardData Then

                Dim ek As Parameters.UR0250.TagMainKeyboardData = eventType
                value = &H0

                ' bit 0 & 1 (data selection)
                value = value Or ek.TextOutputOption

                'bit 2 (output TID data)
                If ek.OutputTID Then
                    value = value Or &H4
                End If

            ElseIf TypeOf eventType Is Parameters.UR0250.TagMainRawDataEvent Then

                Dim er As Parameters.UR0250.TagMainRawDataEvent = eventType
                value = &HFF

                'bit 5 (Output Tag removal event)
                If er.OutputTagRemovalEvent Then
                    SetBit(value, 5, 0)
                End If

                'bit 0 (output TID data)
                If er.OutputTID Then
                    SetBit(value, 0, 0)
                End If

                'bit 1 (output User bank data)
                If er.OutputUserBank Then
                    SetBit(value, 1, 0)
                End If

            End If

            Return value

        End Function

    End Class
End Namespace
