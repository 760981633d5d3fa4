' Extends BytesData with a data-type tag from TagDecodeInfo.DataTypeConstants. The shared
' GetDecodeData overloads copy a byte range the same way BytesData.GetBytesData does and build the
' object through the private constructor, so they are the only way to obtain one. DataTypeName
' passes the tag to TagDecodeInfo.GetEnumDescription each time it is read.
Namespace com.cyteren

    <DebuggerNonUserCode()>
    <DebuggerDisplay("DataType: {DataType}, Data: {ToHexString()}")>
    Friend Class TagDecodeData
        Inherits BytesData

        ''' <summary>
        ''' Receives the type as Int32 and casts it back to the enum; the cast does not check the
        ''' value against the enum's members.
        ''' </summary>
        Private Sub New(ByVal iDataType As Int32, ByVal bIsBitEndian As Boolean, ByVal bBytes() As Byte, ByVal iBitLength As Integer)
            MyBase.New(bIsBitEndian, bBytes, iBitLength)
            DataType = CType(iDataType, TagDecodeInfo.DataTypeConstants)
        End Sub

        Public Overloads Shared Function GetDecodeData(ByVal iDataType As TagDecodeInfo.DataTypeConstants,
                                        ByVal bIsBigEndian As Boolean,
                                        ByVal bBytes() As Byte,
                                        ByVal iByteOffset As Integer,
                                        ByVal iBitLength As Integer) As TagDecodeData
            Dim decodeData As TagDecodeData = Nothing
            If ((Not bBytes Is Nothing) AndAlso (0 < iBitLength)) Then
                ' Same sizing as BytesData: 12 bits copy (12 + 7) >> 3 = 2 bytes. Nothing comes
                ' back for a Nothing array, a non-positive bit count, or a range past the end.
                Dim iByteLength As Integer = ((iBitLength + 7) >> 3)
                If (bBytes.Length >= (iByteOffset + iByteLength)) Then
                    Dim bNewBytes() As Byte = New Byte((iByteLength) - 1) {}
                    Array.Copy(bBytes, iByteOffset, bNewBytes, 0, iByteLength)
                    decodeData = New TagDecodeData(iDataType, bIsBigEndian, bNewBytes, iBitLength)
                End If
            End If
            Return decodeData
        End Function

        Public Overloads Shared Function GetDecodeData(ByVal iDataType As TagDecodeInfo.DataTypeConstants,
                                                       ByVal bIsBigEndian As Boolean,
                                                       ByVal bBytes() As Byte) As TagDecodeData
            Dim decodeData As TagDecodeData = Nothing
            If (Not bBytes Is Nothing) Then
                Dim iBytesLength As Integer = bBytes.Length
                ' Covers the whole array; an empty array has 0 bits and yields Nothing.
                decodeData = GetDecodeData(iDataType, bIsBigEndian, bBytes, 0, (iBytesLength << 3))
            End If
            Return decodeData
        End Function

        Public ReadOnly DataType As TagDecodeInfo.DataTypeConstants

        Public ReadOnly Property DataTypeName As String
            Get
                ' Passes the enum's runtime type along with the value; nothing is cached, so each
                ' read repeats the lookup.
                Dim sDataTypeName As String = TagDecodeInfo.GetEnumDescription(Me.DataType.GetType(), Me.DataType)
                Return sDataTypeName
            End Get
        End Property

    End Class

End Namespace
