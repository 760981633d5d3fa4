' Holds a copied run of bytes with a bit length and a byte-order flag, and renders it as hex, text
' or a 64-bit integer. Instances come from the shared GetBytesData factories or a subclass, and
' these copy the requested range out of the caller's array, so later changes to that array don't
' show through.
Namespace com.cyteren

    <DebuggerNonUserCode()>
    <DebuggerDisplay("Bit Length: {BitLength}, Data: {ToHexString()}")>
    Friend Class BytesData

        ''' <summary>
        ''' A positive bit length larger than the array holds is clamped to its size in bits, so 2
        ''' bytes with 20 bits keep 16. Zero or negative lengths are stored as given, and a Nothing
        ''' array counts as zero bytes.
        ''' </summary>
        Protected Sub New(ByVal bIsBigEndian As Boolean, ByVal bBytes() As Byte, ByVal iBitLength As Integer)
            Dim iOriginalByteLength As Integer = 0
            If (Not bBytes Is Nothing) Then
                iOriginalByteLength = bBytes.Length
            End If
            If (0 < iBitLength) Then
                Dim iOriginalBitLength As Integer = (iOriginalByteLength << 3)
                If ((0 >= iBitLength) OrElse (iOriginalBitLength < iBitLength)) Then
                    iBitLength = iOriginalBitLength
                End If
            End If
            Bytes = bBytes
            BitLength = iBitLength
            IsBigEndian = bIsBigEndian
        End Sub

        Public ReadOnly Property ByteLength As Integer
            Get
                Dim iByteLength As Integer = 0
                If (Not Bytes Is Nothing) Then
                    iByteLength = Bytes.Length
                End If
                Return iByteLength
            End Get
        End Property

        Public ReadOnly IsBigEndian As Boolean

        Public ReadOnly BitLength As Integer
        Public ReadOnly Bytes() As Byte

        Public Overridable Function ToHexString() As String
            Dim sHexString As String = BitConverter.ToString(Bytes).Replace("-", "")
            Return sHexString
        End Function

        ''' <summary>
        ''' Reads up to eight bytes as a signed integer. Big-endian data is reversed on a copy, then
        ''' padded with zeros or cut to eight bytes, which keeps the lowest-order bytes. For
        ''' example, big-endian {01, 02} becomes {02, 01, 0, ...} and gives 258 on a little-endian
        ''' host, since BitConverter follows host order.
        ''' </summary>
        Public Overridable Function ToLong() As Long
            Dim iResult As Long = 0

            If (Not Bytes Is Nothing) Then
                Dim bCalBytes() As Byte = Bytes.Clone()
                If IsBigEndian Then
                    Array.Reverse(bCalBytes)
                End If
                ReDim Preserve bCalBytes(7)
                iResult = BitConverter.ToInt64(bCalBytes, 0)
            End If

            Return iResult
        End Function

        Public Overrides Function ToString() As String
            Dim sString As String = System.Text.Encoding.Default.GetString(Bytes)
            Return sString
        End Function

        Public Shared Function GetBytesData(ByVal bIsBitEndian As Boolean, ByVal bBytes() As Byte, ByVal iByteOffset As Integer, ByVal iBitLength As Integer) As BytesData
            Dim bytesData As BytesData = Nothing
            If ((Not bBytes Is Nothing) AndAlso (0 < iBitLength)) Then
                ' Rounds bits up to whole bytes: 12 bits need (12 + 7) >> 3 = 2 bytes.
                Dim iByteLength As Integer = ((iBitLength + 7) >> 3)
                ' The result is Nothing for a Nothing array, a non-positive bit count, or a range
                ' that runs past the array end.
                If (bBytes.Length >= (iByteOffset + iByteLength)) Then
                    Dim bNewBytes() As Byte = New Byte((iByteLength) - 1) {}
                    Array.Copy(bBytes, iByteOffset, bNewBytes, 0, iByteLength)
                    bytesData = New BytesData(bIsBitEndian, bNewBytes, iBitLength)
                End If
            End If
            Return bytesData
        End Function

        Public Shared Function GetBytesData(ByVal bIsBitEndian As Boolean,
                                            ByVal bBytes() As Byte) As BytesData
            Dim bytesData As BytesData = Nothing
            If (Not bBytes Is Nothing) Then
                Dim iBytesLength As Integer = bBytes.Length
                ' Uses the whole array at its full bit count, so an empty array gives 0 bits and
                ' therefore Nothing.
                bytesData = GetBytesData(bIsBitEndian, bBytes, 0, (iBytesLength << 3))
            End If
            Return bytesData
        End Function

    End Class

End Namespace
