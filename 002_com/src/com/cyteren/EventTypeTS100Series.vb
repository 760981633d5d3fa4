Imports com.cyteren.Extensions

Namespace com.cyteren

    Friend Class EventTypeTS100Series

        Friend Shared Function CheckIsValid(ByVal eventType As BaseEvent) As CheckValidResult
            Return CheckValidResult.IsValidObject
        End Function

        Friend Shared Function ByteToValue(ByVal value As Byte) As BaseEvent
            Dim eventType As BaseEvent = Nothing

            ' Bit 7 picks the type: clear means TagPresentedEventExTS100 and set means
            ' TagPresentedEventTS100. For the latter, bits 5 and 0 are active-low, so a cleared
            ' bit turns the option on; for example &HDF gives removal events on and TID off.
            If (value And (1 << 7)) = 0 Then
                ' Tag Presented Ex event type.
                eventType = New Parameters.TagPresentedEventExTS100()
            Else
                ' Tag Presented event type.
                Dim enableTagRemovalEvent As Boolean = value.GetBit(5) = 0
                Dim includeTID As Boolean = value.GetBit(0) = 0
                Dim periodicalOutput As Boolean = value.GetBit(1) = 0
                eventType = New Parameters.TagPresentedEventTS100(enableTagRemovalEvent, includeTID)
            End If

            Return eventType
        End Function

        ''' <summary>
        ''' TagPresentedEventExTS100 is written as 0, whose clear bit 7 reads back as the Ex type.
        ''' TagPresentedEventTS100 starts from &amp;HFF, clears bit 5 or bit 0 for each option that
        ''' is on, and then sets bit 1. Any other input, including Nothing, stays &amp;HFF.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal eventType As BaseEvent) As Byte
            Dim byteValue As Byte = &HFF

            If TypeOf (eventType) Is Parameters.TagPresentedEventExTS100 Then
                byteValue = 0

            ElseIf TypeOf (eventType) Is Parameters.TagPresentedEventTS100 Then
                Dim tagPresentedEvent As Parameters.TagPresentedEventTS100 = eventType

                byteValue = &HFF
                If tagPresentedEvent.OutputTagRemovalEvent Then
                    byteValue.SetBit(5, 0)
                End If

                If tagPresentedEvent.OutputTID Then
                    byteValue.SetBit(0, 0)
                End If
                byteValue.SetBit(1, 1)
            End If

            Return byteValue
        End Function

    End Class
End Namespace
