Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Forms

Namespace com.cyteren.Extensions
    Public Module BytesExtension
        <System.Runtime.CompilerServices.Extension()>
        Public Function SubArray(ByVal bytes As Byte(), ByVal start As Integer, ByVal length As Integer) As Byte()
            ' When length is at least the array's size, the same array is returned uncopied and
            ' start is ignored; otherwise start + length must stay within bounds, or Array.Copy
            ' throws.
            If bytes.Length <= length Then
                Return bytes
            End If

            Dim subByteArray As Byte() = New Byte(length - 1) {}
            Array.Copy(bytes, start, subByteArray, 0, length)

            Return subByteArray
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function BytesToString(ByVal bytes As Byte()) As String
            ' Each byte becomes two uppercase hex digits with no separator, e.g. {&H0A, &HFF}
            ' gives "0AFF"; an empty array gives an empty string.
            Dim builder As StringBuilder = New StringBuilder()

            For i As Integer = 0 To bytes.Length - 1
                builder.AppendFormat("{0:X2}", bytes(i))
            Next

            Return builder.ToString()
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Function BytesToDebugString(ByVal bytes As Byte()) As String
            Dim builder As StringBuilder = New StringBuilder()

            For i As Integer = 0 To bytes.Length - 1
                builder.AppendFormat("{0:X2} ", bytes(i))
                ' Every 16th byte ends a line, so the text forms rows of sixteen space-separated
                ' hex pairs.
                If (i Mod 16) = 15 Then
                    builder.AppendFormat(vbCrLf)
                End If
            Next

            Return builder.ToString()
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Function BytesEqual(ByVal bytes As Byte(), ByVal bytes2 As Byte()) As Boolean
            Dim returnValue As Boolean = False

            ' The reference check also returns True when both arguments are Nothing, before any
            ' length or element comparison.
            If bytes Is bytes2 Then
                returnValue = True
            ElseIf bytes Is Nothing AndAlso bytes2 Is Nothing Then
                returnValue = True
            ElseIf bytes Is Nothing OrElse bytes2 Is Nothing Then
                returnValue = False
            ElseIf bytes.Length <> bytes2.Length Then
                returnValue = False
            Else
                returnValue = True

                For i As Integer = 0 To bytes.Length - 1
                    If bytes(i) <> bytes2(i) Then
                        returnValue = False
                        Exit For
                    End If
                Next
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' Describes one run of differing bytes as a start index and a count.
        ''' </summary>
        Friend Class Range
            Friend Property Start As Integer
            Friend Property Length As Integer

            Friend Sub New(ByVal start As Integer, ByVal length As Integer)
                Me.Start = start
                Me.Length = length
            End Sub
        End Class

        Private Enum DiffSearchStates
            FindDiffStart = 0
            FindDiffEnd = 1
        End Enum

        <System.Runtime.CompilerServices.Extension()>
        Friend Function GetDifference(ByVal bytes As Byte(), ByVal bytes2 As Byte()) As List(Of Range)
            Dim ranges As List(Of Range) = New List(Of Range)()
            Dim state As DiffSearchStates = DiffSearchStates.FindDiffStart
            Dim start As Integer = 0
            Dim length As Integer = 0

            For i As Integer = 0 To bytes.Length - 1
                If state = DiffSearchStates.FindDiffStart Then
                    If Not bytes(i) = bytes2(i) Then
                        start = i
                        state = DiffSearchStates.FindDiffEnd
                    End If
                ElseIf state = DiffSearchStates.FindDiffEnd Then
                    If bytes(i) = bytes2(i) Then
                        length = i - start
                        ranges.Add(New Range(start, length))
                        state = DiffSearchStates.FindDiffStart
                    End If
                End If

                ' A run still open at the last index is closed here with one extra byte counted,
                ' so {1,2} against {1,3} gives Range(1, 1).
                If Not i < bytes.Length - 1 AndAlso state = DiffSearchStates.FindDiffEnd Then
                    length = i - start + 1
                    ranges.Add(New Range(start, length))
                End If
            Next

            Return ranges
        End Function

    End Module

    Public Module CharExtension
        Private CageCodeTable As HashSet(Of Char) = New HashSet(Of Char)()
        Private AlphanumericSet82Table As HashSet(Of Char) = New HashSet(Of Char)()
        Private HexTable As HashSet(Of Char) = New HashSet(Of Char)()
        Private Alphanumeric6BitTable As HashSet(Of Char) = New HashSet(Of Char)()

        ''' <summary>
        ''' The module's shared constructor fills all four lookup tables once, before any of the Is*
        ''' checks first reads them.
        ''' </summary>
        Sub New()
            Dim tableString As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"

            For Each chars As Char In tableString
                CageCodeTable.Add(chars)
            Next

            ' This set has 10 digits, 26 lowercase letters, 26 uppercase letters and 20
            ' punctuation marks, which makes 82 characters.
            tableString = "0123456789abcdefghijklmnopqrstuvwxyz" + "ABCDEFGHIJKLMNOPQRSTUVWXYZ" + "!""%&'()*+,-./:;<=>?_"

            For Each chars As Char In tableString
                AlphanumericSet82Table.Add(chars)
            Next

            ' Both letter cases are accepted, so 'a' and 'A' both count as hex digits.
            tableString = "0123456789abcdef" + "ABCDEF"

            For Each chars As Char In tableString
                HexTable.Add(chars)
            Next

            ' The 6-bit set allows only '#', '-', '/', the digits and uppercase letters; lowercase
            ' is rejected.
            tableString = "#-/0123456789" + "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

            For Each chars As Char In tableString
                Alphanumeric6BitTable.Add(chars)
            Next

        End Sub

        <System.Runtime.CompilerServices.Extension()>
        Public Function IsCageCode(ByRef whichChar As Char) As Boolean
            Return CageCodeTable.Contains(whichChar)
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function IsAlphanumericSet82(ByRef whichChar As Char) As Boolean
            Return AlphanumericSet82Table.Contains(whichChar)
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function IsHexadecimalDigit(ByRef whichChar As Char) As Boolean
            Return HexTable.Contains(whichChar)
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function IsAlphanumeric6Bit(ByRef whichChar As Char) As Boolean
            Return Alphanumeric6BitTable.Contains(whichChar)
        End Function
    End Module

    Public Module DescriptionExtension

        <System.Runtime.CompilerServices.Extension()>
        Public Function GetDescription(ByVal source As Object, ByVal type As Type) As String
            Dim fi As Reflection.FieldInfo = type.GetField(source.ToString())
            Dim attributes As DescriptionAttribute() = fi.GetCustomAttributes(GetType(DescriptionAttribute), False)
            If (attributes IsNot Nothing AndAlso attributes.Length > 0) Then
                Return attributes(0).Description
            Else
                Return String.Empty
            End If
        End Function

    End Module

    Public Module FormExtension

        ''' <summary>
        ''' This is the Win32 WM_SETREDRAW message; its wParam turns painting of the window on
        ''' (True) or off (False).
        ''' </summary>
        Private Const WM_SETREDRAW As Int32 = &HB
        Private Declare Ansi Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Boolean, ByVal lParam As IntPtr) As Int32

        <System.Runtime.CompilerServices.Extension()>
        Public Sub ResumeDrawing(ByVal Target As Control, ByVal Redraw As Boolean)
            ' Reading Target.Handle creates the window handle if it doesn't exist yet.
            SendMessage(Target.Handle, WM_SETREDRAW, True, 0)
            If Redraw Then
                ' Changes made while drawing was off were never painted, so Refresh forces a full
                ' repaint once painting is turned back on.
                Target.Refresh()
            End If
        End Sub

        <System.Runtime.CompilerServices.Extension()>
        Public Sub SuspendDrawing(ByVal Target As Control)
            ' Calls should be paired with ResumeDrawing; until then the control does not repaint.
            SendMessage(Target.Handle, WM_SETREDRAW, False, 0)
        End Sub

        <System.Runtime.CompilerServices.Extension()>
        Public Sub ResumeDrawing(ByVal Target As Control)
            ' The default overload always repaints after resuming.
            ResumeDrawing(Target, True)
        End Sub

    End Module

    Friend Module IntegerExtension

        <System.Runtime.CompilerServices.Extension()>
        Friend Function GetBit(ByRef whichByte As Integer,
                               ByVal whichBit As Integer) As Integer
            ' Out-of-range indexes are clamped to 0..31, so -3 reads bit 0 and 40 reads bit 31.
            If whichBit < 0 Then
                whichBit = 0
            ElseIf whichBit > 31 Then
                whichBit = 31
            End If

            Dim sample As Integer = 1 << whichBit
            ' The test is <> 0 rather than > 0 because the bit 31 mask is Integer.MinValue, which
            ' is negative.
            If (whichByte And sample) <> 0 Then
                Return 1
            Else
                Return 0
            End If
        End Function

    End Module

    Friend Module SbyteExtension

        <System.Runtime.CompilerServices.Extension()>
        Friend Function ToByte(ByRef sbyteValue As SByte) As Byte
            Dim returnValue As Integer = sbyteValue

            ' A negative value is moved into 0..255 by adding 256, so -1 becomes 255 and -128
            ' becomes 128.
            If sbyteValue < 0 Then
                returnValue += 256
            End If

            Return CByte(returnValue)
        End Function

    End Module

    Public Module StringExtension

        <System.Runtime.CompilerServices.Extension>
        Public Function HexStringToBytes(hexString As String) As Byte()
            Dim bytes As Byte() = Nothing

            If String.IsNullOrEmpty(hexString) Then
                bytes = New Byte() {}
            Else
                Dim byteList As List(Of Byte) = New List(Of Byte)()

                ' An odd-length string gets a trailing "0", so "ABC" parses as "ABC0" and gives
                ' {&HAB, &HC0}.
                If hexString.Length Mod 2 = 1 Then
                    hexString += "0"
                End If

                For i As Integer = 0 To (hexString.Length \ 2) - 1
                    Dim offset As Integer = i * 2
                    Dim value As Integer = 0

                    ' Convert.ToInt32 with base 16 throws FormatException on any pair that isn't
                    ' valid hex.
                    value += Convert.ToInt32(hexString.Substring(offset, 2), 16)

                    byteList.Add(CByte(value))
                Next

                bytes = byteList.ToArray()
            End If

            Return bytes
        End Function

    End Module

    Friend Module ByteExtension

        <System.Runtime.CompilerServices.Extension()>
        Friend Sub SetBit(ByRef whichByte As Byte,
                          ByVal whichBit As Integer,
                          ByVal newValue As Integer)
            ' Unlike GetBit, whichBit is not clamped here, so it must be 0 to 7 for the mask to
            ' fit in a Byte.
            Dim sample As Byte = CByte(1 << whichBit)

            ' Zero clears the bit and any other value sets it; clearing bit 1 of &H0F uses mask
            ' &HFD and gives &H0D.
            If newValue = 0 Then
                sample = Not sample
                whichByte = whichByte And sample
            Else
                whichByte = whichByte Or sample
            End If
        End Sub

        <System.Runtime.CompilerServices.Extension()>
        Friend Function GetBit(ByVal whichByte As Byte,
                               ByVal whichBit As Integer) As Integer
            ' Out-of-range indexes are clamped to 0..7.
            If whichBit < 0 Then
                whichBit = 0
            ElseIf whichBit > 7 Then
                whichBit = 7
            End If

            Dim sample As Byte = CByte(1 << whichBit)
            If (whichByte And sample) > 0 Then
                Return 1
            Else
                Return 0
            End If
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Function ToSByte(ByRef byteValue As Byte) As SByte
            Dim returnValue As Byte = byteValue
            ' When the sign bit is set, the value is rebuilt as -(Not b + 1), the two's-complement
            ' reading, so &HFF gives -1 and &H80 gives -128.
            If byteValue And &H80 Then
                returnValue = Not returnValue
                Return CSByte(-(returnValue + 1))
            Else
                Return CSByte(returnValue)
            End If
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Function GetMsbInt(ByVal bytes As Byte(),
                                  ByVal startIndex As Integer,
                                  ByVal length As Integer) As Integer
            Dim returnValue As Integer = 0

            For i As Integer = 0 To length - 1
                returnValue += bytes(startIndex + i)
                If i <= length - 2 Then
                    returnValue <<= 8
                End If
            Next

            Return returnValue
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Sub SetMsbInt(ByVal bytes As Byte(),
                             ByVal startIndex As Integer,
                             ByVal length As Integer,
                             ByVal newValue As Integer)
            ' Fills from the last byte backward, taking the low eight bits each time, so 258 with
            ' length 2 writes &H01 then &H02. The right shift keeps the sign, so negative values
            ' fill the upper bytes with &HFF.
            For i As Integer = length - 1 To 0 Step -1
                Dim value As Integer = newValue And &HFF

                bytes(startIndex + i) = CByte(value)
                newValue >>= 8
            Next
        End Sub

        <System.Runtime.CompilerServices.Extension()>
        Friend Function GetSByte(ByVal bytes As Byte(),
                                 ByVal index As Integer) As SByte
            Dim returnValue As Byte = bytes(index)

            ' This is the same two's-complement conversion as ToSByte, applied to the byte at
            ' index.
            If bytes(index) And &H80 Then
                returnValue = Not returnValue
                Return CSByte(-(returnValue + 1))
            Else
                Return CSByte(returnValue)
            End If
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Friend Sub SetSByte(ByVal bytes As Byte(),
                            ByVal index As Integer,
                            ByVal newValue As SByte)
            Dim value As Integer = newValue

            ' Negative values are stored as 256 + value, so -1 is written as &HFF.
            If newValue < 0 Then
                value = 256 + value
            End If

            bytes(index) = CByte(value)
        End Sub

    End Module

End Namespace
