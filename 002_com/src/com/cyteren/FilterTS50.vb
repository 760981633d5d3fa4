Namespace com.cyteren
    Friend Class FilterTS50

        ''' <summary>
        ''' Each member is a single-bit mask, so a set of types folds into one byte by Or. Bits 1, 6
        ''' and 7 are not used.
        ''' </summary>
        Public Enum TagDataEncodeType
            UDC = (1 << 0)
            SGTIN_96 = (1 << 2)
            SGTIN_198 = (1 << 5)
            RAW_DATA = (1 << 3)
            ADI = (1 << 4)
        End Enum

        ''' <summary>
        ''' Nothing or an empty set is rejected. The loop stops at the first undefined value it
        ''' meets, and that value appears in the message; for example, {&amp;H04, &amp;H02} fails on
        ''' &amp;H02.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal value As HashSet(Of Byte)) As CheckValidResult
            Dim iniValid As New CheckValidResult
            iniValid.SetValid()

            If value IsNot Nothing AndAlso value.Count > 0 Then
                For Each b As TagDataEncodeType In value
                    If Not [Enum].IsDefined(GetType(TagDataEncodeType), b) Then
                        iniValid.SetInValid(String.Format("Tag Data Encode Type ({0}) is not defined.", b))
                        Exit For
                    End If
                Next
            Else
                iniValid.SetInValid("Tag Data Encode Type can not be null or empty.")
            End If

            Return iniValid
        End Function

        ''' <summary>
        ''' Each defined bit that is set adds its mask to the set, and undefined bits are ignored.
        ''' Example: &amp;H24 gives {&amp;H04, &amp;H20}, which is SGTIN_96 and SGTIN_198. A zero
        ''' byte gives an empty set, which CheckIsValid then rejects.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As HashSet(Of Byte)
            Dim hs As New HashSet(Of Byte)

            For Each value In [Enum].GetValues(GetType(TagDataEncodeType))
                Dim intValue = CInt(value)
                If (eepromByte And intValue) > 0 Then
                    hs.Add(value)
                End If
            Next

            Return hs
        End Function

        ''' <summary>
        ''' Ors every mask together. An empty set gives &amp;H00, and a HashSet cannot hold
        ''' duplicates.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal filter As HashSet(Of Byte)) As Byte
            Dim checkBit As Byte = &H0

            For Each b As Byte In filter
                checkBit = (checkBit Or b)
            Next

            Return checkBit
        End Function

    End Class
End Namespace
