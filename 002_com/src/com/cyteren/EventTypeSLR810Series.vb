Imports com.cyteren.Extensions.ByteExtension
Namespace com.cyteren
    Friend Class EventTypeSLR810Series

        Friend Shared Function CheckIsValid(ByVal eventType As BaseEvent) As CheckValidResult
            Return CheckValidResult.IsValidObject
        End Function

        ''' <summary>
        ''' This uses the UR0250 layout without User Bank. When bit 7 is clear, bits 0 and 1 hold
        ''' the text option and bit 2 means TID. When bit 7 is set, the byte is raw data, and a
        ''' cleared bit 0 enables TID while a cleared bit 5 enables the removal event. Example:
        ''' &amp;HFF is raw with both options off.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As BaseEvent

            Dim valid As BaseEvent = Nothing

            ' check data type
            If (value And &H80) = 0 Then

                ' keyboard
                Dim textOption As Parameters.SLR810.TextOutputOptions = value And &H3
                Dim OutputTID As Boolean = (GetBit(value, 2) = 1)

                valid = New Parameters.SLR810.TagMainKeyboardData(textOption, OutputTID)

            Else

                ' raw
                Dim OutputTID As Boolean = (GetBit(value, 0) = 0)
                Dim OutputTagRemovalEvent As Boolean = (GetBit(value, 5) = 0)

                valid = New Parameters.SLR810.TagMainRawDataEvent(OutputTID, OutputTagRemovalEvent)

            End If

            Return valid

        End Function

        ''' <summary>
        ''' Keyboard data starts from 0, which keeps bit 7 clear. Raw data starts from &amp;HFF and
        ''' only clears bits, so TID plus removal gives &amp;HDE. An unmatched type or Nothing
        ''' returns &amp;HFF, which reads as raw with both options off.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal eventType As BaseEvent) As Byte

            Dim value As Byte = &HFF

            If TypeOf eventType Is Parameters.SLR810.TagMainKeyboardData Then

                Dim ek As Parameters.SLR810.TagMainKeyboardData = eventType
                value = &H0

                ' bit 0 & 1 (data selection)
                value = value Or ek.TextOutputOption

                'bit 2 (output TID data)
                If ek.OutputTID Then
                    value = value Or &H4
                End If

            ElseIf TypeOf eventType Is Parameters.SLR810.TagMainRawDataEvent Then

                Dim er As Parameters.SLR810.TagMainRawDataEvent = eventType
                value = &HFF

                'bit 0 (output TID data)
                If er.OutputTID Then
                    SetBit(value, 0, 0)
                End If

                'bit 5 (Output Tag removal event)
                If er.OutputTagRemovalEvent Then
                    SetBit(value, 5, 0)
                End If

            End If

            Return value

        End Function

    End Class
End Namespace
