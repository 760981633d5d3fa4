' Keeps an in-memory image of a device's register bytes together with a few descriptive strings,
' and raises OnValueChanged when they change. Callers read and write the image as a whole buffer,
' as a hex string, or by typed views: single bytes, single bits, byte or bit ranges, 16- and
' 32-bit integers, and strings. Index and count arguments of type Double use the form byte.bit,
' and they all go through DoubleToByteBit and the bit-level RegisterBytes pair. Change detection
' compares the live registers with a snapshot, so calling TakeSnapshot sets the baseline that
' later writes are measured against. Unwritten register bytes hold &HFF.
Imports System.Text

Namespace CYTEREN.UHF
''' <summary>
''' The debugger treats the whole class as non-user code, so stepping in the debugger passes over
''' its members.
''' </summary>
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Public Class DeviceDataSource

#Region "CONSTANTS"

    ''' <summary>
    ''' Used when RegisterBufferSize is given zero or a negative size, and by the constructor.
    ''' </summary>
    Const DEFAULT_BUFFER_SIZE As Integer = 256

#End Region

#Region "MEMBER - DEVICE DEFAULT VALUES"

    ''' <summary>
    ''' These four strings are separate from the register image, and their setters always raise
    ''' OnValueChanged.
    ''' </summary>
    Private m_szDeviceName As String = "FL20"
    Private m_szFirmwareIdentity As String = "ROM-TXXXX"
    Private m_szFirmwareVersion As String = "V1.0R0"
    Private m_szConnectTo As String = "COM1"

#End Region

#Region "MEMBER - DEVICE REGISTER VALUES BUFFER"

    ''' <summary>
    ''' Always at least 16 bytes and a multiple of 16 once the constructor has run, because only the
    ''' RegisterBufferSize setter allocates it.
    ''' </summary>
    Private m_bRegisters() As Byte          ' Device Registers(Latest)
    ''' <summary>
    ''' Baseline copy for IsValueChanged. It differs from the registers in length as well as content
    ''' after the buffer is resized.
    ''' </summary>
    Private m_bSnapshotBuffer() As Byte     ' Device Registers(Snapshot during getting configuration)

    ''' <summary>
    ''' Single-bit masks indexed by bit number 0 to 7. For example, BIT_MASKS(3) = 8.
    ''' </summary>
    Private Shared ReadOnly BIT_MASKS() As Byte = _
        { _
            1, 2, 4, 8, _
            16, 32, 64, 128 _
        }

    ''' <summary>
    ''' Complement of each BIT_MASKS entry, used to clear one bit. For example, NOT_BIT_MASK(2) =
    ''' &amp;HFB.
    ''' </summary>
    Private Shared ReadOnly NOT_BIT_MASK() As Byte = _
        { _
            (&HFF - 1), (&HFF - 2), (&HFF - 4), (&HFF - 8), _
            (&HFF - 16), (&HFF - 32), (&HFF - 64), (&HFF - 128) _
        }

#End Region

#Region "EVENTS"

    ''' <summary>
    ''' The handler gets only the sender and has to query the properties itself to learn what
    ''' changed.
    ''' </summary>
    Public Delegate Sub OnValueChangedEventHandler(ByVal sender As Object)
    Public Event OnValueChanged As OnValueChangedEventHandler

#End Region

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' Allocates 256 bytes of &amp;HFF and then copies them into the snapshot, so a new instance
    ''' starts with IsValueChanged = False.
    ''' </summary>
    Public Sub New()

        Me.RegisterBufferSize = DEFAULT_BUFFER_SIZE

        TakeSnapshot()

    End Sub

#End Region

#Region "PUBLIC INTERFACE(Snapshot)"

    ''' <summary>
    ''' Copies the current registers so that later IsValueChanged checks and unforced events are
    ''' measured against this moment.
    ''' </summary>
    Public Sub TakeSnapshot()

        Dim nRegisterBufferSize As Integer = -1

        ' -1 stands for "no buffer", so the empty and missing cases both leave the snapshot as
        ' Nothing.
        If m_bRegisters IsNot Nothing Then
            nRegisterBufferSize = m_bRegisters.Length
        End If

        If nRegisterBufferSize > 0 Then

            ReDim m_bSnapshotBuffer(0 To nRegisterBufferSize - 1)

            Array.Copy(m_bRegisters, m_bSnapshotBuffer, nRegisterBufferSize)

        Else

            m_bSnapshotBuffer = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Returns a copy, so callers cannot alter the baseline through the returned array.
    ''' </summary>
    Public ReadOnly Property SnapshotBuffer() As Byte()
        Get
            Return m_bSnapshotBuffer.Clone()
        End Get
    End Property

    ''' <summary>
    ''' True when either buffer is missing or their lengths differ, for example after
    ''' RegisterBufferSize grew without a new snapshot. Otherwise it compares byte by byte and stops
    ''' at the first difference.
    ''' </summary>
    Public ReadOnly Property IsValueChanged() As Boolean
        Get
            Dim bIsValueChanged As Boolean = True

            If m_bRegisters IsNot Nothing AndAlso _
               m_bSnapshotBuffer IsNot Nothing Then

                Dim nBufferSize As Integer = m_bRegisters.Length

                If nBufferSize = m_bSnapshotBuffer.Length Then

                    bIsValueChanged = False

                    Dim nBufferIndex As Integer

                    For nBufferIndex = 0 To nBufferSize - 1

                        If m_bRegisters(nBufferIndex) <> _
                           m_bSnapshotBuffer(nBufferIndex) Then

                            bIsValueChanged = True

                            Exit For

                        End If

                    Next

                End If

            End If

            Return bIsValueChanged
        End Get
    End Property

    ''' <summary>
    ''' Same length and missing-buffer rules as the overload without an argument. An index outside
    ''' the buffer yields False once both buffers have the same length.
    ''' </summary>
    Public ReadOnly Property IsValueChanged(ByVal iRegister As Integer) As Boolean
        Get
            Dim bIsValueChanged As Boolean = True

            If m_bRegisters IsNot Nothing AndAlso _
               m_bSnapshotBuffer IsNot Nothing Then

                Dim nBufferSize As Integer = m_bRegisters.Length

                If nBufferSize = m_bSnapshotBuffer.Length Then

                    bIsValueChanged = False

                    If iRegister >= 0 AndAlso _
                       iRegister <= nBufferSize - 1 Then

                        If m_bRegisters(iRegister) <> _
                           m_bSnapshotBuffer(iRegister) Then

                            bIsValueChanged = True

                        End If

                    End If

                End If

            End If

            Return bIsValueChanged
        End Get
    End Property

#End Region

#Region "PRIVATE INTERFACE(Fire Event)"

    ''' <summary>
    ''' When not forced, the event fires only while the registers differ from the snapshot, not from
    ''' their previous value. Every later write therefore fires again until TakeSnapshot is called.
    ''' Exceptions thrown by handlers are caught and discarded here.
    ''' </summary>
    Private Sub FireOnValueChanged(ByVal bIsForce As Boolean)

        Try

            Dim bIsFire As Boolean = True

            If Not bIsForce Then

                bIsFire = Me.IsValueChanged

            End If

            If bIsFire Then


                RaiseEvent OnValueChanged(Me)

            End If

        Catch ex As Exception


        End Try
    End Sub

    ''' <summary>
    ''' The unforced form used by every register writer.
    ''' </summary>
    Private Sub FireOnValueChanged()

        Call FireOnValueChanged(false)

    End Sub


#End Region

#Region "PRIVATE INTERFACE(One Byte Operation Primitive)"

    ''' <summary>
    ''' Clamps the fill length at the buffer end. For example, a buffer of 32 with offset 20 and
    ''' length 20 fills bytes 20 to 31 only.
    ''' </summary>
    Private Shared Sub fillValueToBytes(ByVal bValue As Byte, ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer)

        If bBuffer IsNot Nothing Then

            Dim nTotalLength As Integer = bBuffer.Length

            If (iOffset + iLength) > nTotalLength Then

                iLength = nTotalLength - iOffset

            End If

            nTotalLength = (iOffset + iLength)

            Dim nIndex As Integer

            For nIndex = iOffset To nTotalLength - 1

                bBuffer(nIndex) = bValue

            Next

        End If

    End Sub

#End Region

#Region "PUBLIC INTERFACE(Register Buffer Property)"

    ''' <summary>
    ''' The getter reports 0 when no buffer exists. The setter rounds up to a multiple of 16,
    ''' resizes while keeping existing bytes, and fills any new bytes with &amp;HFF.
    ''' </summary>
    Public Property RegisterBufferSize() As Integer

        Get
            Dim nRegisterBufferSize As Integer = 0

            If m_bRegisters IsNot Nothing Then
                nRegisterBufferSize = m_bRegisters.Length
            End If

            Return nRegisterBufferSize
        End Get

        Set(ByVal value As Integer)

            ' Zero or negative becomes 256. Otherwise the value rounds up to 16, so 20 gives
            ' (20+15) And &H7FFFFFF0 = 32, and 16 stays 16.
            If value <= 0 Then

                value = DEFAULT_BUFFER_SIZE

            Else

                ' 16 byte alignment
                value = (value + 15) And (&H7FFFFFF0)

            End If

            If m_bRegisters Is Nothing Then

                ReDim m_bRegisters(0 To value - 1)
                fillValueToBytes(&HFF, m_bRegisters, 0, value)

            Else

                Dim nOldBufferSize As Integer = m_bRegisters.Length

                ' Shrinking drops the bytes past the new end. The setter raises no event and does
                ' not touch the snapshot.
                REDIM PRESERVE m_bRegisters(0 To value - 1)

                If nOldBufferSize < value Then

                    fillValueToBytes(&HFF, m_bRegisters, nOldBufferSize, value - nOldBufferSize)
                End If

            End If
        End Set

    End Property

    ''' <summary>
    ''' The getter returns a copy. The setter overwrites from byte 0 and grows the buffer (rounded
    ''' up to 16) only when the input is longer. Bytes past the input's length keep their values.
    ''' </summary>
    Public Property RegisterBuffer() As Byte()

        Get
            Return m_bRegisters.Clone()
        End Get

        Set(ByVal value As Byte())

            If value IsNot Nothing Then
                If m_bRegisters Is Nothing OrElse value.Length > m_bRegisters.Length Then
                    Me.RegisterBufferSize = value.Length
                End If

                Array.Copy(value, m_bRegisters, value.Length)

                ' Unforced, so the event is raised only if the result differs from the snapshot.
                FireOnValueChanged()

            End If

        End Set

    End Property

    ''' <summary>
    ''' The getter gives two uppercase hex digits per byte with no separators, for example
    ''' {&amp;H0A, &amp;HFF} gives "0AFF". The setter parses pairs and stores them through
    ''' RegisterBuffer.
    ''' </summary>
    Public Property RegisterBufferHex() As String

        Get

            Dim szBufferHex As String = Nothing

            If m_bRegisters IsNot Nothing Then
                szBufferHex = BitConverter.ToString(m_bRegisters).Replace("-", "")
            End If

            Return szBufferHex

        End Get

        Set(ByVal value As String)

            If value IsNot Nothing Then

                ' Rounds up so an odd-length string still gets a slot for its last digit. For
                ' example, "ABC" gives 2 bytes, &HAB and &H0C.
                Dim nByteCount As Integer = (value.Length + 1) >> 1
                Dim bBinary() As Byte
                
                ReDim bBinary(0 To nByteCount - 1)

                Dim nIndex, nBinaryIndex As Integer
                nBinaryIndex = 0

                For nIndex = 1 To value.Length Step 2

                    ' Mid is 1-based, and on the last pair of an odd-length string it returns a
                    ' single digit. Parsing stops at the first pair that is not hex, and the pairs
                    ' before it are kept.
                    If Byte.TryParse(Mid(value, nIndex, 2), System.Globalization.NumberStyles.HexNumber, Nothing, bBinary(nBinaryIndex)) = False Then
                        Exit For
                    End If

                    nBinaryIndex = nBinaryIndex + 1

                Next

                ' Trims the array to the bytes actually parsed, so an invalid first pair leaves an
                ' empty array, which writes nothing but still reaches the change check.
                If nBinaryIndex <> nByteCount Then
                    ReDim Preserve bBinary(0 To nBinaryIndex - 1)
                End If

                Me.RegisterBuffer = bBinary

            End If

        End Set

    End Property

#End Region

#Region "PUBLIC INTERFACE(Device Default Value Property)"

    ''' <summary>
    ''' The four descriptive setters force the event even when the new value equals the old one.
    ''' </summary>
    Public Property DeviceName() As String

        Get
            Return m_szDeviceName
        End Get

        Set(ByVal value As String)

            m_szDeviceName = value

            FireOnValueChanged(True)

        End Set

    End Property

    Public Property FirmwareIdentity() As String

        Get
            Return m_szFirmwareIdentity
        End Get

        Set(ByVal value As String)

            m_szFirmwareIdentity = value

            FireOnValueChanged(True)

        End Set

    End Property

    Public Property FirmwareVersion() As String

        Get
            Return m_szFirmwareVersion
        End Get

        Set(ByVal value As String)

            m_szFirmwareVersion = value

            FireOnValueChanged(True)
        End Set

    End Property

    Public Property ConnectTo() As String

        Get
            Return m_szConnectTo
        End Get

        Set(ByVal value As String)

            m_szConnectTo = value

            FireOnValueChanged(True)

        End Set

    End Property

#End Region


#Region "PUBLIC INTERFACE(Register Buffer Value Access Property)"
    
    ''' <summary>
    ''' Splits a byte.bit number. The integer part gives the byte index. The first decimal digit
    ''' gives the bit number, and adding 0.09 absorbs binary rounding such as 0.3 stored as 0.2999.
    ''' </summary>
    Private Sub DoubleToByteBit(ByRef dblValue As Double, ByRef iByte As Integer, ByRef iBit As Integer)

        Dim dblIntValue As Double

        dblIntValue = Int(dblValue)
        iByte = dblIntValue

        If dblIntValue = dblValue Then
            iBit = 0
        Else
            ' Example: 3.5 gives frac 0.5, (0.59)*10 = 5.9, so bit 5. A digit of 8 or 9 is masked
            ' by And 7 to 0 or 1.
            iBit = Int((dblValue - dblIntValue + 0.09) * 10) And 7
        End If

    End Sub

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by byte) - Format is <index name>"

    ''' <summary>
    ''' Plain byte access. Reads outside the buffer return &amp;HFF, the same as unwritten bytes.
    ''' Writes outside it are dropped, with a debug message in both cases.
    ''' </summary>
    Public Property Register(ByVal Index As Integer) As Byte
        Get
            Dim bValue As Byte

            Try

                If Index >= 0 AndAlso Index < m_bRegisters.Length Then

                    bValue = m_bRegisters(Index)

                Else

                    bValue = &HFF

                    System.Diagnostics.Debug.Print("DeviceDataSource.Register - Out of range")
                End If

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.Register - " & ex.ToString())

            End Try

            Return bValue

        End Get

        Set(ByVal bValue As Byte)

            Try

                ' The bounds check keeps out-of-range writes from reaching the array, so the event
                ' is considered only for stored values.
                If Index >= 0 AndAlso Index < m_bRegisters.Length Then

                    m_bRegisters(Index) = bValue

                    FireOnValueChanged()

                Else

                    System.Diagnostics.Debug.Print("DeviceDataSource.Register - Out of range")
                End If


            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.Register - " & ex.ToString())

            End Try

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by Bit) - Format is <index name>.<bit index>"

    ''' <summary>
    ''' Reads or writes one bit addressed as byte.bit, for example 4.7 is bit 7 of byte 4. The
    ''' getter returns 1 or 0, and 0 also when the address is out of range.
    ''' </summary>
    Public Property RegisterBit(ByVal Index As Double) As Byte

        Get
            Dim iByteIndex, iBitIndex As Integer
            Dim bValue As Byte = 0

            Try

                DoubleToByteBit(Index, iByteIndex, iBitIndex)

                If (m_bRegisters(iByteIndex) And BIT_MASKS(iBitIndex)) <> 0 Then

                    bValue = 1

                End If

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBit - " & ex.ToString())

            End Try

            Return bValue

        End Get

        Set(ByVal bValue As Byte)

            Dim iByteIndex, iBitIndex As Integer

            Try

                DoubleToByteBit(Index, iByteIndex, iBitIndex)

                ' Only the value 1 sets the bit. Every other byte value, such as 2, clears it.
                If bValue = 1 Then

                    m_bRegisters(iByteIndex) = m_bRegisters(iByteIndex) Or BIT_MASKS(iBitIndex)

                Else

                    m_bRegisters(iByteIndex) = m_bRegisters(iByteIndex) And NOT_BIT_MASK(iBitIndex)

                End If

                FireOnValueChanged()

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBit - " & ex.ToString())

            End Try

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by Boolean) - Format is <index name>.<bit index>"

    ''' <summary>
    ''' Same byte.bit addressing as RegisterBit but typed as Boolean. Out-of-range reads return
    ''' False, and out-of-range writes are logged and skipped.
    ''' </summary>
    Public Property RegisterBoolean(ByVal Index As Double) As Boolean

        Get
            Dim iByteIndex, iBitIndex As Integer
            Dim bValue As Boolean = False

            Try

                DoubleToByteBit(Index, iByteIndex, iBitIndex)

                If (m_bRegisters(iByteIndex) And BIT_MASKS(iBitIndex)) <> 0 Then

                    bValue = true

                End If

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBoolean - " & ex.ToString())

            End Try

            Return bValue

        End Get

        Set(ByVal bValue As Boolean)

            Dim iByteIndex, iBitIndex As Integer

            Try

                DoubleToByteBit(Index, iByteIndex, iBitIndex)

                If bValue Then

                    m_bRegisters(iByteIndex) = m_bRegisters(iByteIndex) Or BIT_MASKS(iBitIndex)

                Else

                    m_bRegisters(iByteIndex) = m_bRegisters(iByteIndex) And NOT_BIT_MASK(iBitIndex)

                End If

                FireOnValueChanged()

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBoolean - " & ex.ToString())

            End Try

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by byte group) - Format is <index name, count, undefined-bit value>"

    ''' <summary>
    ''' Whole-byte range access. The returned array always has the requested Count length, and
    ''' positions past the buffer end stay 0. For example, with 256 bytes, Index 250 and Count 10
    ''' copies 6 bytes and leaves 4 zeros.
    ''' </summary>
    Public Property RegisterBytes(ByVal Index As Integer, _
                               ByVal Count As Integer) As Byte()

        Get

            Dim bByte() As Byte
            ' Sized before clamping, so the caller always gets Count bytes. A negative Index makes
            ' Array.Copy throw, which is caught, and the array stays all zeros.
            ReDim bByte(0 To Count - 1)

            Try

                If Index + Count > m_bRegisters.Length Then

                    Count = m_bRegisters.Length - Index
                    If Count < 0 Then Count = 0

                End If

                If Count > 0 Then

                    Array.Copy(m_bRegisters, Index, bByte, 0, Count)

                End If

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())

            End Try

            Return bByte

        End Get

        Set(ByVal value() As Byte)

            Try

                ' Writes are clamped at the buffer end. A value shorter than Count is padded with
                ' zeros on a local copy, so the caller's array is unchanged.
                If Index + Count > m_bRegisters.Length Then

                    Count = m_bRegisters.Length - Index
                    If Count < 0 Then Count = 0

                End If

                If Count > 0 Then

                    If value.Length < Count Then

                        Redim Preserve value(0 To Count - 1)

                    End If

                    Array.Copy(value, 0, m_bRegisters, Index, Count)

                    FireOnValueChanged()

                End If

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())

            End Try

        End Set

    End Property

    ''' <summary>
    ''' Bit-level range read. Index and Count are both byte.bit. For example, Count 1.3 means 11
    ''' bits. The bits come back packed from bit 0 of the result, in the same order as in the
    ''' registers.
    ''' </summary>
    Public Property RegisterBytes(ByVal Index As Double, _
                               ByVal Count As Double) As Byte()

        Get
            Dim bByte() As Byte = Nothing

            Dim iCountByteIndex, iCountBitIndex As Integer
            Dim iIndexByteIndex, iIndexBitIndex As Integer

            DoubleToByteBit(Index, iIndexByteIndex, iIndexBitIndex)
            DoubleToByteBit(Count, iCountByteIndex, iCountBitIndex)

            ' For faster processing - byte compatible
            If iIndexBitIndex = 0 AndAlso iCountBitIndex = 0 Then

                If iCountByteIndex > 0 Then

                    ReDim bByte(0 To iCountByteIndex - 1)

                    Try
                        
                        Array.Copy(m_bRegisters, iIndexByteIndex, bByte, 0, iCountByteIndex)

                    Catch ex As Exception

                        System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())

                    End Try

                End If

                ' An out-of-range copy is caught, and the zero-filled array is still returned.
                Return bByte

            End If

            ' Make return buffer

            If iCountBitIndex = 0 Then

                ' The result holds ceil(bits/8) bytes. For example, 11 bits need 2 bytes, and the
                ' top 5 bits of the last byte stay 0.
                ReDim bByte(0 To iCountByteIndex - 1)

            Else

                ReDim bByte(0 To iCountByteIndex)               ' 8bit align

            End If

            ' nEndBitIndex is how many bits remain in the first source byte above the start bit,
            ' for example 5 when starting at bit 3.
            Dim nEndBitIndex As Integer = 8 - iIndexBitIndex

            Dim nBitCount As Integer = (iCountByteIndex << 3) + iCountBitIndex

            Dim bBitMask, bNotBitMask As Byte

            bBitMask = (1 << iIndexBitIndex) - 1
            bNotBitMask = (&HFF - bBitMask)

            Dim nByteIndex As Integer
            Dim iSrcIndex As Integer = iIndexByteIndex

            ' Start aligned to a byte but with a fractional Count: whole bytes are copied, and the
            ' last byte keeps only its low remaining bits.
            If iIndexBitIndex = 0 Then

                Dim nEndIndex As Integer

                nEndIndex = bByte.Length - 1

                For nByteIndex = 0 To nEndIndex

                    Try


                        ' Read only upper 8 bit
                        If nBitCount > 7 Then

                            bByte(nByteIndex) = m_bRegisters(iSrcIndex)

                            nBitCount = nBitCount - 8
                            iSrcIndex = iSrcIndex + 1

                        Else

                            ' Read less 8 bit

                            If nBitCount > 0 Then

                                ' For example, 3 remaining bits give mask 7, so only bits 0 to 2
                                ' of the source byte are kept.
                                bBitMask = (1 << nBitCount) - 1

                                bByte(nByteIndex) = (m_bRegisters(iSrcIndex) And bBitMask)

                            Else

                                Exit For

                            End If

                        End If

                    Catch ex As Exception

                        System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())
                        Exit For

                    End Try

                Next

            Else

                Dim nEndIndex As Integer

                nEndIndex = bByte.Length - 1

                ' Unaligned start: each output byte is built from the upper (8-k) bits of one
                ' register and the lower k bits of the next, where k is the start bit.
                For nByteIndex = 0 To (nEndIndex)

                    Try

                        ' Fewer bits are left than this source byte still holds above k, so the
                        ' bits are masked in place and then shifted down, which ends the read.
                        If nBitCount < nEndBitIndex Then

                            bNotBitMask = ((1 << nBitCount) - 1) << iIndexBitIndex

                            bByte(nByteIndex) = ((m_bRegisters(iSrcIndex) And bNotBitMask) >> (iIndexBitIndex And 7))

                            nBitCount = 0

                        Else

                            ' Takes bits k to 7 of the source into bits 0 to (7-k) of the output.
                            ' The shift on a Byte drops the bits below k.
                            bByte(nByteIndex) = (m_bRegisters(iSrcIndex) >> (iIndexBitIndex And 7))

                            nBitCount = nBitCount - nEndBitIndex
                        End If

                        ' next source byte index

                        iSrcIndex = iSrcIndex + 1

                        ' Example: Index 2.3 and Count 1.0 gives k = 3. Bits 3 to 7 of register 2
                        ' go to bits 0 to 4, then this step adds bits 0 to 2 of register 3 as bits
                        ' 5 to 7.
                        If nBitCount > 0 Then

                            ' Only part of the next register's low k bits is needed, so it is
                            ' masked before shifting up. Any remainder left after that would be
                            ' read in the next loop pass.
                            If nBitCount < iIndexBitIndex Then

                                bBitMask = (1 << nBitCount) - 1
                                bByte(nByteIndex) = bByte(nByteIndex) Or (((m_bRegisters(iSrcIndex)) And bBitMask) << (nEndBitIndex And 7))

                                nBitCount = 0

                            Else

                                ' A Byte shift left discards the bits above k, so exactly the low
                                ' k bits of the next register land in the output's top bits.
                                bByte(nByteIndex) = bByte(nByteIndex) Or (m_bRegisters(iSrcIndex) << (nEndBitIndex And 7))
                                nBitCount = nBitCount - iIndexBitIndex

                            End If

                        End If

                    Catch ex As Exception

                        System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())
                        Exit For

                    End Try

                Next

            End If
            Return bByte

        End Get

        Set(ByVal value() As Byte)

            ' Mirror of the bit-level getter. Bits from value are written into the registers
            ' starting at Index, and registers outside the addressed bits keep their other bits.
            ' The event fires only if some stored byte actually changed.
            Dim iCountByteIndex, iCountBitIndex As Integer
            Dim iIndexByteIndex, iIndexBitIndex As Integer
            Dim bIsValueChanged As Boolean = False

            DoubleToByteBit(Index, iIndexByteIndex, iIndexBitIndex)
            DoubleToByteBit(Count, iCountByteIndex, iCountBitIndex)

            Dim nEndBitIndex As Integer

            Dim bValueAtCurrentBit As Byte

            ' For faster processing - byte compatible
            If iIndexBitIndex = 0 AndAlso iCountBitIndex = 0 Then

                ' Aligned case: the comparison runs before the copy, so an unchanged write raises
                ' no event. A short value is padded with zeros on a local copy.
                If iCountByteIndex > 0 Then

                    Try
                        ' Check buffer length
                        If value.Length < iCountByteIndex Then
                            ReDim Preserve value(0 To iCountByteIndex - 1)
                        End If

                        Dim nByteIndex As Integer

                        For nByteIndex = 0 To iCountByteIndex - 1

                            If value(nByteIndex) <> m_bRegisters(iIndexByteIndex + nByteIndex) Then

                                bIsValueChanged = True
                                Exit For

                            End If

                        Next

                        ' Array.Copy checks bounds before copying anything, so a range past the
                        ' end writes nothing and the exception is caught.
                        Array.Copy(value, 0, m_bRegisters, iIndexByteIndex, iCountByteIndex)

                        If bIsValueChanged Then

                            FireOnValueChanged()

                        End If

                    Catch ex As Exception

                        System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())

                    End Try

                End If

            Else

                Dim bBitMask, bNotBitMask As Byte

                nEndBitIndex = 8 - iIndexBitIndex

                ' Total bits to write, for example Count 2.4 gives 20.
                Dim nBitCount As Integer = (iCountByteIndex << 3) + iCountBitIndex


                bBitMask = (1 << iIndexBitIndex) - 1
                bNotBitMask = (&HFF - bBitMask)

                Dim nByteIndex As Integer
                Dim iSrcIndex As Integer = iIndexByteIndex

                ' Start aligned with a fractional Count: whole bytes are copied, then the low
                ' remaining bits of the next value byte go into the register's low bits. The loop
                ' is bounded by value.Length, so a shorter value leaves the remaining addressed
                ' bits untouched.
                If iIndexBitIndex = 0 Then

                    For nByteIndex = 0 To value.Length - 1

                        Try


                            ' Read only upper 8 bit
                            If nBitCount > 7 Then

                                If m_bRegisters(iSrcIndex) <> value(nByteIndex) Then

                                    bIsValueChanged = True

                                End If

                                m_bRegisters(iSrcIndex) = value(nByteIndex)
                                nBitCount = nBitCount - 8
                                iSrcIndex = iSrcIndex + 1

                            Else

                                ' Read less 8 bit

                                If nBitCount > 0 Then

                                    bBitMask = (1 << nBitCount) - 1
                                    bNotBitMask = (&HFF - bBitMask)

                                    ' Here nEndBitIndex is 8, and And 7 makes the shift 0, so the
                                    ' value's low bits go straight into the register's low bits,
                                    ' matching the getter.
                                    bValueAtCurrentBit = (m_bRegisters(iSrcIndex) And bNotBitMask) Or ((value(nByteIndex) >> (nEndBitIndex And 7)) And bBitMask)


                                    If m_bRegisters(iSrcIndex) <> bValueAtCurrentBit Then

                                        bIsValueChanged = True

                                    End If

                                    m_bRegisters(iSrcIndex) = bValueAtCurrentBit
                                    nBitCount = 0

                                Else

                                    Exit For

                                End If

                            End If

                        Catch ex As Exception

                            System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())
                            Exit For

                        End Try

                    Next

                Else

                    ' Unaligned start: each value byte is split. Its low (8-k) bits fill bits k to
                    ' 7 of the current register, and its high k bits fill bits 0 to (k-1) of the
                    ' next register.
                    For nByteIndex = 0 To value.Length - 1

                        If nBitCount > 0 Then
                            Try


                                ' If the write ends inside this register, only the target bits are
                                ' replaced. Otherwise the register's low k bits are kept through
                                ' the original bBitMask, and the shifted value fills the rest.
                                If nBitCount < nEndBitIndex Then

                                    bNotBitMask = ((1 << nBitCount) - 1) << iIndexBitIndex
                                    bBitMask = (&HFF - bNotBitMask)


                                    ' Example: k = 2 with 3 bits gives mask &H1C. Register bits 2
                                    ' to 4 take value bits 0 to 2, and all other register bits
                                    ' stay.
                                    bValueAtCurrentBit = (m_bRegisters(iSrcIndex) And bBitMask) Or _
                                                        (((value(nByteIndex) << (iIndexBitIndex And 7))) And bNotBitMask)


                                    If m_bRegisters(iSrcIndex) <> bValueAtCurrentBit Then

                                        bIsValueChanged = True

                                    End If

                                    m_bRegisters(iSrcIndex) = bValueAtCurrentBit

                                    nBitCount = 0

                                Else

                                    ' make masked value to byte
                                    bValueAtCurrentBit = ((m_bRegisters(iSrcIndex) And bBitMask) Or ((value(nByteIndex) << (iIndexBitIndex And 7))))


                                    If m_bRegisters(iSrcIndex) <> bValueAtCurrentBit Then

                                        bIsValueChanged = True

                                    End If

                                    m_bRegisters(iSrcIndex) = bValueAtCurrentBit
                                    nBitCount = nBitCount - nEndBitIndex

                                End If

                                ' next source byte index

                                iSrcIndex = iSrcIndex + 1

                                ' The masks changed by the partial branches are only used when
                                ' nBitCount has just become 0. That ends the loop, so full-width
                                ' passes always see the initial masks.
                                If nBitCount > 0 Then

                                    If nBitCount < iIndexBitIndex Then

                                        bBitMask = (1 << nBitCount) - 1
                                        bNotBitMask = (&HFF - bBitMask)

                                        bValueAtCurrentBit = (m_bRegisters(iSrcIndex) And bNotBitMask) Or ((value(nByteIndex) >> (nEndBitIndex And 7)) And bBitMask)
                                        If m_bRegisters(iSrcIndex) <> bValueAtCurrentBit Then bIsValueChanged = True
                                        m_bRegisters(iSrcIndex) = bValueAtCurrentBit

                                        nBitCount = 0

                                    Else

                                        ' bNotBitMask here still keeps the register's top (8-k)
                                        ' bits, while the value's top k bits are shifted down into
                                        ' the freed low bits. For example, Index 2.3 and value
                                        ' &HFF puts 7 into bits 0 to 2 of register 3.
                                        bValueAtCurrentBit = (m_bRegisters(iSrcIndex) And bNotBitMask) Or ((value(nByteIndex) >> (nEndBitIndex And 7)))
                                        If m_bRegisters(iSrcIndex) <> bValueAtCurrentBit Then bIsValueChanged = True
                                        m_bRegisters(iSrcIndex) = bValueAtCurrentBit

                                        nBitCount = nBitCount - iIndexBitIndex
                                    End If
                                End If

                            Catch ex As Exception

                                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterBytes - " & ex.ToString())
                                Exit For

                            End Try
                        Else

                            Exit For

                        End If

                    Next

                End If

                ' A single notification covers the whole range, and only when some byte really
                ' changed.
                If bIsValueChanged Then

                    FireOnValueChanged()

                End If

            End If

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by byte) - USE FOR CONFIG.xml to VALIDATE VALUES"

    ''' <summary>
    ''' Delegates to Register, so out-of-range reads give &amp;HFF and out-of-range writes are
    ''' skipped.
    ''' </summary>
    Public Property RegisterByte(ByVal Index As Integer) As Byte

        Get
            Return Register(Index)
        End Get

        Set(ByVal bValue As Byte)

            Register(Index) = bValue

        End Set
    End Property

    ''' <summary>
    ''' Reads or writes up to 8 bits at byte.bit through the bit-level RegisterBytes. The default
    ''' Count of 1 means one whole byte. For example, Index 3.2 and Count 0.4 returns bits 2 to 5 of
    ''' byte 3 as a value from 0 to 15.
    ''' </summary>
    Public Property RegisterByte(ByVal Index As Double, Optional ByVal Count As Double = 1) As Byte

        Get

            Dim bBuffer() As Byte

            bBuffer = RegisterBytes(Index, Count)

            Dim bValue As Byte

            Try
                ' When the aligned read returns Nothing (Count 0), the exception is caught and the
                ' result is 0.
                bValue = bBuffer(0)
                bBuffer = Nothing
            Catch ex As Exception
                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterByte - " & ex.ToString())
            End Try

            Return bValue

        End Get

        Set(ByVal bValue As Byte)

            Dim bBuffer(0 To 0) As Byte

            bBuffer(0) = bValue

            ' A Count wider than one byte pads the single byte with zeros in the aligned case.
            RegisterBytes(Index, Count) = bBuffer

            bBuffer = Nothing

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by Unsigned 16bit Integer) - USE FOR CONFIG.xml to VALIDATE VALUES"

    ''' <summary>
    ''' Reads Count bytes, 2 by default, with the byte-index RegisterBytes and decodes them with
    ''' BitConverter, in the platform's byte order. A Count of 1 pads the high byte with 0.
    ''' </summary>
    Public Property RegisterUShort(ByVal Index As Integer, Optional ByVal Count As Integer = 2) As UShort

        Get

            Dim bBuffer() As Byte

            bBuffer = RegisterBytes(Index, Count)

            Dim nValue As Integer

            Try
                ' BitConverter needs at least 2 bytes. Bytes past the second are ignored.
                If bBuffer.Length < 2 Then ReDim Preserve bBuffer(0 To 1)
                nValue = BitConverter.ToUInt16(bBuffer, 0)
                bBuffer = Nothing
            Catch ex As Exception
                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterInteger - " & ex.ToString())
            End Try

            Return nValue

        End Get

        Set(ByVal nValue As UShort)

            Dim bBuffer() As Byte

            ' GetBytes gives 2 bytes. A Count of 1 writes only the first one, and a larger Count
            ' writes zeros after them.
            bBuffer = BitConverter.GetBytes(nValue)

            RegisterBytes(Index, Count) = bBuffer

            bBuffer = Nothing

        End Set

    End Property

    ''' <summary>
    ''' Same conversion as the Integer overload, but the range goes through the bit-level
    ''' RegisterBytes. For example, Count 1.4 reads 12 bits, and the missing high bits are zero.
    ''' </summary>
    Public Property RegisterUShort(ByVal Index As Double, Optional ByVal Count As Double = 2) As UShort

        Get

            Dim bBuffer() As Byte

            bBuffer = RegisterBytes(Index, Count)

            Dim nValue As Integer

            Try
                If bBuffer.Length < 2 Then ReDim Preserve bBuffer(0 To 1)
                nValue = BitConverter.ToUInt16(bBuffer, 0)
                bBuffer = Nothing
            Catch ex As Exception
                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterInteger - " & ex.ToString())
            End Try

            Return nValue

        End Get

        Set(ByVal nValue As UShort)

            Dim bBuffer() As Byte

            bBuffer = BitConverter.GetBytes(nValue)

            RegisterBytes(Index, Count) = bBuffer

            bBuffer = Nothing

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by Signed 32bit Integer) - USE FOR CONFIG.xml to VALIDATE VALUES"

    ''' <summary>
    ''' Reads Count bytes, 4 by default, as a signed 32-bit value in BitConverter's byte order,
    ''' padding a shorter read with zero high bytes.
    ''' </summary>
    Public Property RegisterInteger(ByVal Index As Integer, Optional ByVal Count As Integer = 4) As Integer

        Get

            Dim bBuffer() As Byte

            bBuffer = RegisterBytes(Index, Count)

            Dim nValue As Integer

            Try
                If bBuffer.Length < 4 Then ReDim Preserve bBuffer(0 To 3)
                nValue = BitConverter.ToInt32(bBuffer, 0)
                bBuffer = Nothing
            Catch ex As Exception
                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterInteger - " & ex.ToString())
            End Try

            Return nValue

        End Get

        Set(ByVal iValue As Integer)

            Dim bBuffer() As Byte

            ' GetBytes gives 4 bytes. The byte-range setter writes at most Count of them and pads
            ' a larger Count with zeros.
            bBuffer = BitConverter.GetBytes(iValue)

            RegisterBytes(Index, Count) = bBuffer

            bBuffer = Nothing

        End Set

    End Property

    ''' <summary>
    ''' Bit-addressed form. A Count such as 2.4 packs 20 bits, and BitConverter decodes the result
    ''' after zero padding.
    ''' </summary>
    Public Property RegisterInteger(ByVal Index As Double, Optional ByVal Count As Double = 4) As Integer

        Get

            Dim bBuffer() As Byte

            bBuffer = RegisterBytes(Index, Count)

            Dim nValue As Integer

            Try
                If bBuffer.Length < 4 Then ReDim Preserve bBuffer(0 To 3)
                nValue = BitConverter.ToInt32(bBuffer, 0)
                bBuffer = Nothing
            Catch ex As Exception
                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterInteger - " & ex.ToString())
            End Try

            Return nValue

        End Get

        Set(ByVal iValue As Integer)

            Dim bBuffer() As Byte

            bBuffer = BitConverter.GetBytes(iValue)

            RegisterBytes(Index, Count) = bBuffer

            bBuffer = Nothing

        End Set

    End Property

#End Region

#Region "-- PUBLIC INTERFACE(Register Buffer Value Access by String) - USE FOR CONFIG.xml to VALIDATE VALUES"

    ''' <summary>
    ''' Fixed-width text field of Count bytes, decoded and encoded with Encoding.Default. With
    ''' bIsNullString, a byte of &amp;HFF or 0 ends the text when reading, and padding is written as
    ''' &amp;HFF.
    ''' </summary>
    Public Property RegisterString(ByVal Index As Integer, _
                                   ByVal Count As Integer, _
                                   Optional ByVal bIsNullString As Boolean = True) As String

        Get
            Dim bByte() As Byte = Nothing
            Dim szValue As String = Nothing
            Dim nStringLength As Integer

            Try
                ' Unlike RegisterBytes, a range that does not fit throws here, and the getter
                ' returns Nothing.
                ReDim bByte(0 To Count - 1)

                Array.Copy(m_bRegisters, Index, bByte, 0, Count)

                nStringLength = bByte.Length

                If bIsNullString Then

                    Dim nByteIndex As Integer

                    For nByteIndex = 0 To Count - 1

                        ' &HFF also counts as a terminator because unwritten registers hold &HFF.
                        If bByte(nByteIndex) = &HFF OrElse bByte(nByteIndex) = 0 Then
                            nStringLength = nByteIndex
                            Exit For
                        End If

                    Next

                End If

                ' An empty field yields Nothing, not an empty string.
                If nStringLength > 0 Then

                    szValue = System.Text.Encoding.Default.GetString(bByte, 0, nStringLength)

                End If

                bByte = Nothing

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterString - " & ex.ToString())

            End Try

            Return szValue

        End Get

        Set(ByVal szValue As String)

            Dim bByte() As Byte = Nothing

            Try


                ' A Nothing argument makes GetBytes throw. The exception is caught and nothing is
                ' written.
                bByte = System.Text.Encoding.Default.GetBytes(szValue)

                Dim nStringLength As Integer = bByte.Length

                ' Padding to Count fills with zeros. With bIsNullString these are replaced by &HFF
                ' below.
                If nStringLength < Count Then

                    ReDim Preserve bByte(0 To Count - 1)

                End If

                If bIsNullString Then

                    Dim nByteIndex As Integer

                    For nByteIndex = nStringLength To Count - 1

                        bByte(nByteIndex) = &HFF

                    Next

                End If

                ' Exactly Count bytes are written, so longer text is cut to fit the field.
                Array.Copy(bByte, 0, m_bRegisters, Index, Count)
                bByte = Nothing

                FireOnValueChanged()

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterString - " & ex.ToString())

            End Try

        End Set

    End Property

    ''' <summary>
    ''' Same string rules, but the field is addressed as byte.bit through the bit-level
    ''' RegisterBytes, so it may start inside a byte.
    ''' </summary>
    Public Property RegisterString(ByVal Index As Double, _
                                   ByVal Count As Double, _
                                   Optional ByVal bIsNullString As Boolean = True) As String

        Get
            Dim bByte() As Byte = Nothing
            Dim szValue As String = Nothing
            Dim nStringLength As Integer

            Try
               
                ' An aligned Count of 0 returns Nothing, so bByte.Length throws. The exception is
                ' caught, and the getter returns Nothing.
                bByte = RegisterBytes(Index, Count)

                nStringLength = bByte.Length

                If bIsNullString Then

                    Dim nByteIndex As Integer

                    For nByteIndex = 0 To bByte.Length - 1

                        If bByte(nByteIndex) = &HFF OrElse bByte(nByteIndex) = 0 Then
                            nStringLength = nByteIndex
                            Exit For
                        End If

                    Next


                End If

                If nStringLength > 0 Then

                    szValue = System.Text.Encoding.Default.GetString(bByte, 0, nStringLength)

                End If

                bByte = Nothing

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterString - " & ex.ToString())

            End Try

            Return szValue

        End Get

        Set(ByVal szValue As String)

            Dim bByte() As Byte = Nothing

            Try


                bByte = System.Text.Encoding.Default.GetBytes(szValue)

                Dim nStringLength As Integer = bByte.Length

                If nStringLength < Count Then

                    ' Padding is sized from Count in whole bytes through CInt. The bit part of
                    ' Count matters only to the bit-level setter, which writes just the bits Count
                    ' names.
                    ReDim Preserve bByte(0 To CInt(Count - 1))

                End If

                If bIsNullString Then

                    Dim nByteIndex As Integer

                    For nByteIndex = nStringLength To CInt(Count - 1)

                        bByte(nByteIndex) = &HFF

                    Next

                End If

                ' The bit-level setter raises the event only when some register byte actually
                ' changed.
                RegisterBytes(Index, Count) = bByte
                bByte = Nothing

            Catch ex As Exception

                System.Diagnostics.Debug.Print("DeviceDataSource.RegisterString - " & ex.ToString())

            End Try

        End Set

    End Property

#End Region

#End Region

End Class
End Namespace
