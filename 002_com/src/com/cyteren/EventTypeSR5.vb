Imports com.cyteren.Extensions.ByteExtension
Namespace com.cyteren
    Friend Class EventTypeSR5

        Friend Shared Function CheckIsValid(ByVal eventType As BaseEvent) As CheckValidResult

            Dim valid As CheckValidResult = Nothing

            valid = CheckValidResult.IsValidObject

            Return valid

        End Function

        ''' <summary>
        ''' There are three layouts. When bit 7 is clear, the byte is plain text: bits 0 and 1 hold
        ''' the field option, and bits 2 and 3 set TID and User Bank, both active-high. When bits 7
        ''' and 4 are both set, the byte is raw data with active-high TID (bit 0) and User Bank (bit
        ''' 1). When bit 7 is set and bit 4 is clear, the byte is decoded data. In both bit-7-set
        ''' layouts, a clear bit 5 enables the removal event.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal value As Byte) As BaseEvent

            Dim valid As BaseEvent = Nothing

            ' check data type
            If (value And &H80) = 0 Then

                ' plain text
                Dim ptf1Op As Parameters.SR5.EventTypePlainTextFeild1Options = value And &H3
                Dim OutputTID As Boolean = (GetBit(value, 2) = 1)
                Dim OutputUserBank As Boolean = (GetBit(value, 3) = 1)

                valid = New Parameters.SR5.TagDataPlainText(ptf1Op, OutputTID, OutputUserBank)


            Else

                ' raw
                If GetBit(value, 4) = 1 Then

                    Dim OutputTagRemovalEvent As Boolean = (GetBit(value, 5) = 0)
                    Dim OutputTID As Boolean = (GetBit(value, 0) = 1)
                    Dim OutputUserBank As Boolean = (GetBit(value, 1) = 1)

                    valid = New Parameters.SR5.TagRawData(OutputTID, OutputUserBank, OutputTagRemovalEvent)

                Else

                    Dim OutputTagRemovalEvent As Boolean = (GetBit(value, 5) = 0)

                    valid = New Parameters.SR5.TagDecodedData(OutputTagRemovalEvent)

                End If

            End If

            Return valid

        End Function

        ''' <summary>
        ''' Unlike the other event classes, this starts from 0 and only sets bits. An unmatched type
        ''' or Nothing returns &amp;H00, which reads back as plain text with every option off.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal eventType As BaseEvent) As Byte

            Dim value As Byte = &H0

            If TypeOf eventType Is Parameters.SR5.TagDataPlainText Then

                Dim ptdf As Parameters.SR5.TagDataPlainText = eventType

                'bit 0 & 1 (data selection)
                value = value + ptdf.EventTypePlainTextField1

                'bit 2 (output TID data)
                If ptdf.OutputTID Then
                    value = value Or &H4
                End If

                'bit 3 (output User bank data)
                If ptdf.OutputUserBank Then
                    value = value Or &H8
                End If

            ElseIf TypeOf eventType Is Parameters.SR5.TagRawData Then

                Dim er As Parameters.SR5.TagRawData = eventType
                ' A set bit 7 tells ByteToValue that this is not the plain-text layout; bit 4 marks raw data.
                value = value Or &H80 Or &H10

                'bit 0 (output TID data)
                If er.OutputTID Then
                    value = value Or &H1
                End If

                'bit 1 (output User bank data)
                If er.OutputUserBank Then
                    value = value Or &H2
                End If

                'bit 5 (Omit output tag remove event)
                If Not er.OutputTagRemovalEvent Then
                    ' A set bit 5 suppresses the removal event, which is the inverse of the flag.
                    value = value Or &H20
                End If

            ElseIf TypeOf eventType Is Parameters.SR5.TagDecodedData Then

                ' Example: decoded data with the removal event off gives &H80 Or &H20 = &HA0.
                value = value Or &H80

                Dim etd As Parameters.SR5.TagDecodedData = eventType

                'bit 5 (Omit output tag remove event)
                If Not etd.OutputTagRemovalEvent Then
                    value = value Or &H20
                End If

            End If

            Return value

        End Function

    End Class
End Namespace
