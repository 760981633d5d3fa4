Namespace com.cyteren
    Friend Class FilterTS100Series
        ''' <summary>
        ''' Each member is one bit of the stored byte, so several encodings can be enabled at once.
        ''' </summary>
        Friend Enum TagDataEncodeType As Byte
            UDC = &H1 ' UHF Decoding Center
            EAN_UPC_EAS = &H2 ' Apparel Industry (for EAN UPC EAS)
            EAN_UPC = &H4 ' General Industry (for EAN UPC)
            RAW_DATA = &H8 ' RAW DATA
        End Enum

        ''' <summary>
        ''' Invalid when the set is Nothing or empty, or holds any byte that is not exactly one
        ''' member; the message names the first such byte.
        ''' </summary>
        Friend Shared Function CheckIsValid(ByVal value As HashSet(Of Byte)) As CheckValidResult
            Dim result As New CheckValidResult

            result.SetValid()

            If value IsNot Nothing AndAlso (value.Count > 0) Then
                For Each item As Byte In value
                    ' check if value has any value that is not currently definded.
                    ' then the value is not valid.
                    If Not System.Enum.IsDefined(GetType(TagDataEncodeType), CType(item, TagDataEncodeType)) Then
                        result.SetInValid(String.Format("Tag Data Encode Type ({0}) is not defined.", item))
                        Exit For
                    End If
                Next

            Else
                result.SetInValid("Tag Data Encode Type can not be null or empty.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Bits 0..3 map to the flags &amp;H01, &amp;H02, &amp;H04 and &amp;H08, and bits 4..7 are
        ''' ignored. For example &amp;H0A gives {&amp;H02, &amp;H08}, which is EAN_UPC_EAS and
        ''' RAW_DATA.
        ''' </summary>
        Friend Shared Function ByteToValue(ByVal eepromByte As Byte) As HashSet(Of Byte)
            Dim filter As New HashSet(Of Byte)

            For i As Int32 = 0 To 3
                If (CByte((eepromByte >> (i And 7)) And &H1)) <> &H0 Then
                    filter.Add(&H1 << i)
                End If
            Next

            Return filter
        End Function

        ''' <summary>
        ''' ORs the flags back together, so {&amp;H02, &amp;H08} gives &amp;H0A. An empty set gives
        ''' 0, and a Nothing set throws in the For Each, which CheckIsValid rules out.
        ''' </summary>
        Friend Shared Function ValueToByte(ByVal filter As HashSet(Of Byte)) As Byte
            Dim sum As Byte = 0

            For Each bit As Byte In filter
                sum = sum Or bit
            Next

            Return sum
        End Function
    End Class
End Namespace
