Imports System.Text

Namespace CYTEREN.UHF
    ''' <summary>
    ''' A growable queue of bytes. The live bytes sit in Buffer from LBound for Size bytes; Append
    ''' adds at the end and Take removes from the front. Numbers are copied little-endian, text in
    ''' Encoding.Default. Every CopyTo and Take returns the count of bytes copied, 0 for none.
    ''' </summary>
    Public Class ByteBuffer
        Public Buffer As Byte() = New Byte(15) {}
        Private m_iSize As Integer

        ''' <summary>Take moves the remaining bytes to the front, so the first live byte is always at 0.</summary>
        Public ReadOnly Property LBound As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return m_iSize
            End Get
        End Property

        Public Function GetSize() As Integer
            Return m_iSize
        End Function

        Public Overridable Function GetDataSize() As Integer
            Return m_iSize
        End Function

        Public Sub Clear()
            m_iSize = 0
        End Sub

        ''' <summary>Sets Size to iSize, so Buffer(LBound) to Buffer(LBound + iSize - 1) can be written.</summary>
        Public Sub AllocMem(ByVal iSize As Integer)
            If Buffer.Length < iSize Then ReDim Preserve Buffer(iSize - 1)
            m_iSize = Math.Max(iSize, 0)
        End Sub

        Public Sub Append(ByVal bValue As Byte)
            Append(New Byte() {bValue}, 0, 1)
        End Sub

        Public Sub Append(ByVal bValues As Byte())
            If bValues IsNot Nothing Then Append(bValues, 0, bValues.Length)
        End Sub

        Public Sub Append(ByVal bValues As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer)
            If bValues Is Nothing OrElse iLength <= 0 Then Return
            Dim iOld As Integer = m_iSize
            AllocMem(m_iSize + iLength)
            Array.Copy(bValues, iOffset, Buffer, iOld, iLength)
        End Sub

        ''' <summary>
        ''' Copies up to iLength bytes (all when -1) to Value from iOffset on. A Value of Nothing is
        ''' made to fit; an existing one is not grown.
        ''' </summary>
        Public Function CopyTo(ByRef Value As Byte(), Optional ByVal iOffset As Integer = 0, Optional ByVal iLength As Integer = -1) As Integer
            Return CopyRange(LBound, m_iSize, Value, iOffset, iLength)
        End Function

        Public Function CopyTo(ByRef Value As Byte) As Integer
            Dim lValue As Long
            CopyTo = CopyNumber(LBound, m_iSize, 1, lValue)
            Value = CByte(lValue)
        End Function

        Public Function CopyTo(ByRef Value As Short) As Integer
            Dim lValue As Long
            CopyTo = CopyNumber(LBound, m_iSize, 2, lValue)
            Value = CShort(If(lValue > Short.MaxValue, lValue - &H10000L, lValue))
        End Function

        Public Function CopyTo(ByRef Value As Integer) As Integer
            Dim lValue As Long
            CopyTo = CopyNumber(LBound, m_iSize, 4, lValue)
            Value = CInt(If(lValue > Integer.MaxValue, lValue - &H100000000L, lValue))
        End Function

        Public Function CopyTo(ByRef Value As String) As Integer
            Value = Encoding.Default.GetString(Buffer, LBound, m_iSize)
            Return m_iSize
        End Function

        Public Function Take(ByRef Value As Byte) As Integer
            Take = CopyTo(Value)
            Remove(Take)
        End Function

        ''' <summary>Takes every byte; Value is Nothing when the buffer is empty.</summary>
        Public Function Take(ByRef Value As Byte()) As Integer
            Value = Nothing
            Take = CopyTo(Value)
            Remove(Take)
        End Function

        Public Function Take(ByVal Value As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Take = CopyTo(Value, iOffset, iLength)
            Remove(Take)
        End Function

        Private Sub Remove(ByVal iCount As Integer)
            If iCount <= 0 Then Return
            Array.Copy(Buffer, iCount, Buffer, 0, m_iSize - iCount)
            m_iSize -= iCount
        End Sub

        Protected Function CopyRange(ByVal iStart As Integer, ByVal iAvailable As Integer, ByRef Value As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
            Dim iCount As Integer = iAvailable
            If iLength >= 0 AndAlso iLength < iCount Then iCount = iLength
            If Value Is Nothing Then
                If iCount <= 0 Then Return 0
                ReDim Value(iOffset + iCount - 1)
            ElseIf iOffset + iCount > Value.Length Then
                iCount = Value.Length - iOffset
            End If
            If iCount <= 0 Then Return 0
            Array.Copy(Buffer, iStart, Value, iOffset, iCount)
            Return iCount
        End Function

        Protected Function CopyNumber(ByVal iStart As Integer, ByVal iAvailable As Integer, ByVal iBytes As Integer, ByRef lValue As Long) As Integer
            Dim iCount As Integer = Math.Min(iAvailable, iBytes)
            lValue = 0
            For iIndex As Integer = iCount - 1 To 0 Step -1
                lValue = (lValue << 8) Or Buffer(iStart + iIndex)
            Next
            Return Math.Max(iCount, 0)
        End Function
    End Class

    ''' <summary>
    ''' One GNetPlus frame without its SOH: address, function, length, data and the two CRC bytes.
    ''' The GNetCopyTo overloads copy the data field, that is the length byte's count of bytes from
    ''' offset 3, cut to what the buffer holds.
    ''' </summary>
    Public Class GNetBuffer
        Inherits ByteBuffer

        Private Const DATA_OFFSET As Integer = 3

        Public Sub New()
        End Sub

        Public Sub New(ByVal bValues As Byte())
            Append(bValues)
        End Sub

        Public Sub New(ByVal bValues As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer)
            Append(bValues, iOffset, iLength)
        End Sub

        ''' <summary>The length byte's count, cut to the data bytes held.</summary>
        Public Overrides Function GetDataSize() As Integer
            If Size <= DATA_OFFSET Then Return 0
            Return Math.Min(CInt(Buffer(2)), Size - DATA_OFFSET)
        End Function

        ''' <summary>True when fewer bytes are held than the length byte and the header need.</summary>
        Public ReadOnly Property IsLostByte As Boolean
            Get
                Return Size < DATA_OFFSET OrElse Size < Buffer(2) + 5
            End Get
        End Property

        Public Function GNetCopyTo(ByRef Value As Byte(), Optional ByVal iOffset As Integer = 0, Optional ByVal iLength As Integer = -1) As Integer
            Return CopyRange(DATA_OFFSET, GetDataSize(), Value, iOffset, iLength)
        End Function

        Public Function GNetCopyTo(ByRef Value As Byte) As Integer
            Dim lValue As Long
            GNetCopyTo = CopyNumber(DATA_OFFSET, GetDataSize(), 1, lValue)
            Value = CByte(lValue)
        End Function

        Public Function GNetCopyTo(ByRef Value As Short) As Integer
            Dim lValue As Long
            GNetCopyTo = CopyNumber(DATA_OFFSET, GetDataSize(), 2, lValue)
            Value = CShort(If(lValue > Short.MaxValue, lValue - &H10000L, lValue))
        End Function

        Public Function GNetCopyTo(ByRef Value As Integer) As Integer
            Dim lValue As Long
            GNetCopyTo = CopyNumber(DATA_OFFSET, GetDataSize(), 4, lValue)
            Value = CInt(If(lValue > Integer.MaxValue, lValue - &H100000000L, lValue))
        End Function

        Public Function GNetCopyTo(ByRef Value As String) As Integer
            Dim iCount As Integer = GetDataSize()
            Value = Encoding.Default.GetString(Buffer, DATA_OFFSET, iCount)
            Return iCount
        End Function
    End Class
End Namespace
