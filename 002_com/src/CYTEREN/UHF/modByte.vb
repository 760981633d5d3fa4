' Converts between strings, hex text and byte arrays using the system default code page.
' TXTToBytes turns text with backslash escapes into raw bytes, HexToBytes and HexToString parse
' hex digits, and the remaining helpers format bytes as hex or text. Most helpers return Nothing
' rather than an empty array when the input is Nothing or empty, and LenX supplies the byte counts
' that TXTToBytes and StringToBytes test.
Namespace CYTEREN.UHF
<System.Diagnostics.DebuggerNonUserCode()> _
Friend Module modByte

    ''' <summary>
    ''' Cong' ham chuyen Text sang mang MegaByte 
    ''' </summary>
    Public Function TXTToBytes(szData As String) As Byte()
        Dim iLen As Integer

        Dim bData() As Byte
        Dim bIsSlash As Boolean

        Dim iLo As Integer
        Dim iIndex As Integer

        Dim szTmp As String = ""
        Dim bTmp As Byte

        Dim szChar As String

        Dim bData2() As Byte = Nothing

        ' After a backslash, another backslash gives a backslash, n gives 13, t gives 9 (case
        ' ignored), two hex digits give that byte, and any other character is kept without the
        ' backslash. For example A\41\n yields 41 41 0D.
        iLen = LenX(szData)
        If iLen > 0 Then

            bData = System.Text.Encoding.Default.GetBytes(szData)

            bIsSlash = False

            iLo = LBound(bData)

            ' Decodes in place: iLo is the write position and never passes the read position,
            ' since each escape is at least as long as its output.
            For iIndex = LBound(bData) To UBound(bData)

                If (Not bIsSlash) Then
                    If bData(iIndex) = Asc("\") Then
                        bIsSlash = True
                    Else
                        If (iIndex <> iLo) Then
                            bData(iLo) = bData(iIndex)
                        End If

                        iLo = iLo + 1
                    End If

                Else

                    bTmp = bData(iIndex)

                    szChar = Chr(bTmp)

                    Select Case UCase(szChar)
                        Case "\"
                            bTmp = Asc("\")
                            bIsSlash = False

                        Case "N"
                            bTmp = 13
                            bIsSlash = False

                        Case "T"
                            bTmp = 9
                            bIsSlash = False

                        ' A single hex digit followed by a non-hex character is flushed as its own
                        ' byte before that character, so \4x gives 04 then x; a trailing backslash
                        ' or a lone trailing digit is dropped when the loop ends.
                        Case "0" To "9", "A" To "F"
                            szTmp = szTmp & szChar

                            If (Len(szTmp) = 2) Then
                                bTmp = Val("&H" & szTmp)

                                szTmp = Nothing
                                bIsSlash = False
                            End If

                        Case Else
                            bIsSlash = False
                    End Select
                    If (Not bIsSlash) Then

                        If szTmp <> Nothing Then
                            bData(iLo) = Val("&H" & Right(szTmp, 2))

                            iLo = iLo + 1
                            szTmp = Nothing
                        End If

                        bData(iLo) = bTmp

                        iLo = iLo + 1
                    End If

                End If
            Next iIndex

            ' Copies only the decoded prefix; input that decodes to nothing returns Nothing.
            If iLo > 0 Then

                ReDim bData2(iLo + LBound(bData) - 1)

                Array.Copy(bData, 0, bData2, 0, iLo)
            End If
        End If

        Return bData2
    End Function

    Public Function LenX(szData As String) As Integer
        Dim iLen As Integer = 0

        If (szData IsNot Nothing) Then
            iLen = System.Text.Encoding.Default.GetByteCount(szData)
        End If
        Return iLen
    End Function

    ''' <summary>
    ''' Odd-length input gets a leading zero, so ABC is read as 0A BC. Each character shifts the
    ''' Byte accumulator left by four, dropping the older nibble, and every second character stores
    ''' the finished byte back into the same buffer. An invalid character stops parsing and keeps
    ''' only the bytes completed before it; with none, Nothing is returned.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Function HexToBytes(szHex As String) As Byte()
        Dim iLen As Integer = 0

        Dim bData() As Byte = Nothing

        If (szHex IsNot Nothing) Then
            iLen = szHex.Length
        End If

        If iLen > 0 Then

            If ((iLen And 1) = 1) Then
                szHex = "0" & szHex
            End If

            bData = System.Text.Encoding.Default.GetBytes(szHex)

            iLen = bData.Length

            Dim iLo As Integer
            Dim iIndex As Integer
            Dim bTmp As Byte

            For iIndex = 0 To (iLen - 1)

                bTmp = bTmp << 4

                Select Case bData(iIndex)
                    Case &H30 To &H39L
                        bTmp = bTmp Or (bData(iIndex) - &H30)

                    Case &H41 To &H46L
                        bTmp = bTmp Or (bData(iIndex) - &H41 + 10)

                    Case &H61 To &H66L
                        bTmp = bTmp Or (bData(iIndex) - &H61 + 10)

                    Case Else
                        Debug.WriteLine("modByte.HexToBytes() - Data:" & szHex & vbNewLine)
                        Exit For

                End Select

                If (iIndex And &H1) <> 0 Then

                    bData(iLo) = bTmp

                    iLo = iLo + 1
                End If
            Next iIndex

            If iLo > 0 Then
                ReDim Preserve bData(iLo - 1)
            Else
                bData = Nothing
            End If
        End If
        Return bData
    End Function

    Public Function HexToString(szHex As String) As String
        Dim szData As String = Nothing

        Dim bData As Byte() = HexToBytes(szHex)

        If bData IsNot Nothing Then
            szData = System.Text.Encoding.Default.GetString(bData, 0, bData.Length)
        End If

        Return szData
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing.
    ''' </summary>
    Public Function BytesSize(bData As Byte()) As Integer

        If (bData IsNot Nothing) Then
            BytesSize = bData.Length
        End If
    End Function

    ''' <summary>
    ''' Uppercase and always two digits, e.g. 10 gives 0A.
    ''' </summary>
    Public Function ByteToHex(bData As Byte) As String
        Return bData.ToString("X").PadLeft(2, "0"c)
    End Function

    Public Function BytesToHex(bData As Byte(), Optional Delimiter As String = Nothing) As String

        Dim szDataHex As String = Nothing

        Try
            ' BitConverter yields text such as 0A-FF; the dashes are swapped for Delimiter, or
            ' removed when it is Nothing. A Nothing array throws inside the Try and leaves the
            ' result Nothing.
            szDataHex = System.BitConverter.ToString(bData).Replace("-", Delimiter)
        Catch ex As System.Exception
        End Try
        Return szDataHex
    End Function

    Public Function BytesToString(bData As Byte()) As String

        Dim szData As String = Nothing

        If bData IsNot Nothing Then
            szData = System.Text.Encoding.Default.GetString(bData, 0, bData.Length)
        End If

        Return szData
    End Function

    ''' <summary>
    ''' Nothing or empty input returns Nothing, not an empty array.
    ''' </summary>
    Public Function StringToBytes(szData As String) As Byte()
        Dim iLen As Integer

        Dim bData() As Byte = Nothing

        iLen = LenX(szData)
        If iLen > 0 Then
            bData = System.Text.Encoding.Default.GetBytes(szData)
        End If

        Return bData
    End Function

End Module
End Namespace
