' Encrypts and decrypts AES blocks (128-bit block; 128-, 192- or 256-bit keys) with log tables and
' combined round lookup tables in GF(2^8). gentables fills the field, S-box, round-constant and
' round tables. gkey then expands a key into the forward schedule m_fkey and the reversed,
' InvMixColumns-adjusted schedule m_rkey. Encrypt and Decrypt read those instance fields to
' transform one block in place, so calls must follow that order. The ECB methods run the whole
' sequence on each call over a zero-padded buffer. EncryptData and DecryptData also fit the key to
' 16, 24 or 32 bytes and carry a 4-byte length prefix.
Namespace com.cyteren

    <DebuggerNonUserCode()>
    Friend Class CRijndael
        Private Enum KeyCodeLengthConstants
            AES_128_BITS_BYTES = 16
            AES_196_BITS_BYTES = 24
            AES_256_BITS_BYTES = 32
        End Enum

        Private Const BYTE_MASK As Integer = &HFF
        ''' <summary>
        ''' InvMixColumns coefficients 0B, 0D, 09, 0E, set by the constructor; InvMixCol and the
        ''' m_rtable build read them.
        ''' </summary>
        Private m_InCo(0 To 3) As Byte
        Private m_fbsub(0 To 255) As Byte
        Private m_rbsub(0 To 255) As Byte
        ''' <summary>
        ''' m_ptab(i) holds 3 to the power i in the field, and m_ltab maps a value back to that
        ''' exponent, so bmul multiplies by adding logs.
        ''' </summary>
        Private m_ptab(0 To 255) As Byte
        Private m_ltab(0 To 255) As Byte
        ''' <summary>
        ''' Each entry packs the S-box output for the index byte, already multiplied by the
        ''' MixColumns (or inverse) coefficients, so a round needs only lookups, rotations and XORs.
        ''' </summary>
        Private m_ftable(0 To 255) As Integer
        Private m_rtable(0 To 255) As Integer
        ''' <summary>
        ''' Round constants, each double the last in the field; the key expansion takes one per
        ''' group of Nk words.
        ''' </summary>
        Private m_rco(0 To 29) As Integer
        Private m_Nk As Integer 'key length in 32 bit words (ie. AES 128=4, 192=6, 256=8)
        Private m_Nb As Integer 'block length in 32 bit words (always 4 for AES)
        Private m_Nr As Integer 'number of rounds (AES 128=10, 192=12, 256=14)
        ''' <summary>
        ''' ShiftRows source columns: three entries per state column (rows 1 to 3) for up to eight
        ''' columns; m_ri holds the inverse shifts.
        ''' </summary>
        Private m_fi(0 To 23) As Byte
        Private m_ri(0 To 23) As Byte
        ''' <summary>
        ''' Only Nb*(Nr+1) words are filled, at most 4*15 = 60; m_rkey is the decryption schedule
        ''' derived from the same words.
        ''' </summary>
        Private m_fkey(0 To 119) As Integer
        Private m_rkey(0 To 119) As Integer

        ''' <summary>
        ''' Only the coefficients are set here; every table stays zero until gentables runs.
        ''' </summary>
        Public Sub New()
            m_InCo(0) = CByte(&HB)
            m_InCo(1) = CByte(&HD)
            m_InCo(2) = CByte(&H9)
            m_InCo(3) = CByte(&HE)
        End Sub

        ''' <summary>
        ''' Logical right shift for a signed Integer: after the first one-bit shift the sign bit is
        ''' cleared, so no sign copies enter the top. RShift(&amp;H80000000, 8): &gt;&gt;1 gives
        ''' &amp;HC0000000, the mask gives &amp;H40000000, &gt;&gt;7 gives &amp;H00800000. A count
        ''' below 1 still shifts by one bit.
        ''' </summary>
        Private Function RShift(ByVal lValue As Integer, ByVal iShiftBits As Short) As Integer
            lValue = lValue >> 1
            If (0 > lValue) Then
                lValue = lValue And &H7FFFFFFF
            End If
            iShiftBits = (iShiftBits - 1S)
            If (0 < iShiftBits) Then
                lValue = lValue >> iShiftBits
            End If
            Return lValue
        End Function

        ''' <summary>
        ''' Callers rotate by 8, 16 or 24, which keeps the RShift count at 24, 16 or 8.
        ''' </summary>
        Private Function RotateLeft(ByVal lValue As Integer, ByVal iShiftBits As Short) As Integer
            Return (lValue << iShiftBits) Or (RShift(lValue, CShort(32S - iShiftBits)))
        End Function

        Private Function RotateLeftByte(ByVal bytValue As Byte, ByVal bytShiftBits As Byte) As Byte
            Return CByte((bytValue << (bytShiftBits And 7)) Or (bytValue >> ((8 - bytShiftBits) And 7)))
        End Function

        ''' <summary>
        ''' Packing and unpacking follow BitConverter's host byte order; on a little-endian host,
        ''' byte 0 is the low-order byte that the round code selects with And BYTE_MASK.
        ''' </summary>
        Private Function Pack(ByVal b() As Byte) As Integer
            Return BitConverter.ToInt32(b, 0)
        End Function

        Private Function PackFrom(ByVal b() As Byte, ByVal k As Integer) As Integer
            Return BitConverter.ToInt32(b, k)
        End Function

        ''' <summary>
        ''' Replaces the caller's array reference with a new 4-byte array, so whatever array was
        ''' passed in is discarded.
        ''' </summary>
        Private Sub Unpack(ByVal a As Integer, ByRef b() As Byte)
            b = BitConverter.GetBytes(a)
        End Sub

        ''' <summary>
        ''' Writes the word's four bytes into b at k; b needs at least k + 4 bytes.
        ''' </summary>
        Private Sub UnpackFrom(ByVal a As Integer, ByVal b() As Byte, ByVal k As Integer)
            Dim bytes() As Byte = BitConverter.GetBytes(a)
            Array.Copy(bytes, 0, b, k, 4)
        End Sub

        ''' <summary>
        ''' Multiplies by 2 in GF(2^8). Shifting a Byte left drops the top bit, and 1B reduces the
        ''' result when that bit was set. So 80 gives 00 Xor 1B = 1B, while 57 gives AE.
        ''' </summary>
        Private Function xtime(ByVal a As Byte) As Byte
            Dim b As Byte = 0
            If ((a And &H80) <> 0) Then
                b = &H1B
            End If
            a = (a << 1)
            a = (a Xor b)
            Return a
        End Function

        ''' <summary>
        ''' Multiplies in the field through the log tables; zero has no logarithm, so it is handled
        ''' first. E.g. bmul(3, 3) = m_ptab((1 + 1) Mod 255) = m_ptab(2) = 5; Mod 255 works because
        ''' the powers repeat every 255 steps.
        ''' </summary>
        Private Function bmul(ByVal x As Byte, ByVal y As Byte) As Byte
            Dim bResult As Byte = 0
            If ((x <> 0) AndAlso (y <> 0)) Then
                bResult = m_ptab(CInt(((CInt(m_ltab(CInt(x))) _
                            + m_ltab(CInt(y))) Mod BYTE_MASK)))
            End If
            Return bResult
        End Function

        Private Function SubByte(ByVal a As Integer) As Integer
            Dim b() As Byte = New Byte((4) - 1) {}
            Unpack(a, b)
            b(0) = m_fbsub(CInt(b(0)))
            b(1) = m_fbsub(CInt(b(1)))
            b(2) = m_fbsub(CInt(b(2)))
            b(3) = m_fbsub(CInt(b(3)))
            Return Pack(b)
        End Function

        ''' <summary>
        ''' XORs the field products of matching bytes, so the result always fits in the low byte.
        ''' </summary>
        Private Function product(ByVal x As Integer,
                        ByVal y As Integer) As Integer

            'return inner product of two words
            Dim a(0 To 3) As Byte
            Dim b(0 To 3) As Byte

            Unpack(x, a)
            Unpack(y, b)
            Return (bmul(a(0), b(0)) Xor bmul(a(1), b(1)) _
                    Xor bmul(a(2), b(2)) Xor bmul(a(3), b(3)))
        End Function

        ''' <summary>
        ''' Each output byte is the inner product of the column with the coefficient word. Between
        ''' bytes, a rotation by 24 bits moves the coefficients one position along.
        ''' </summary>
        Private Function InvMixCol(ByVal x As Integer) As Integer

            'Apply InvMixColumn operation to 32 bit word
            Dim m As Integer
            Dim a(0 To 3) As Byte
            m = Pack(m_InCo)
            a(3) = CByte(product(m, x))
            m = RotateLeft(m, 24)
            a(2) = CByte(product(m, x))
            m = RotateLeft(m, 24)
            a(1) = CByte(product(m, x))
            m = RotateLeft(m, 24)
            a(0) = CByte(product(m, x))
            Return Pack(a)
        End Function

        ''' <summary>
        ''' Computes one S-box entry: m_ptab(255 - log x) is the inverse, followed by the affine
        ''' step. Copying y into bits 8-15 makes the shifts by 7, 6, 5, 4 act as left rotations by 1
        ''' to 4 within the low byte, and 99 (63) is the affine constant. For x = 1: the terms 01,
        ''' 02, 04, 08, 10 XOR to 1F, and 1F Xor 63 = 7C. The log tables must already exist.
        ''' </summary>
        Private Function ByteSub(ByVal x As Byte) As Byte
            Dim y As Integer = m_ptab(CInt((BYTE_MASK - m_ltab(CInt(x)))))
            'multiplicative inverse
            y = (y << 8) Or y
            Return (CType((BYTE_MASK _
                           And (99 Xor (y Xor (y >> 7) Xor (y >> 6) _
                                        Xor (y >> 5) Xor (y >> 4)))),
                   Byte))
        End Function

        Public Sub gentables()

            'generate tables
            Dim y As Integer
            Dim b As Byte
            Dim a(0 To 3) As Byte

            'generate discrete log and exponentiation tables
            m_ltab(0) = 0
            m_ptab(0) = 1
            m_ltab(1) = 0
            m_ptab(1) = 3
            m_ltab(3) = 1
            ' Each power is the previous one times 3, computed as p Xor xtime(p); e.g. m_ptab(2) =
            ' 3 Xor 6 = 5.
            For y = 2 To BYTE_MASK
                m_ptab(y) = m_ptab(y - 1) Xor xtime(m_ptab(y - 1))
                m_ltab(CInt(m_ptab(y))) = CType(y, Byte)
            Next y

            'generate sbox
            m_fbsub(0) = &H63
            m_rbsub(&H63) = 0
            ' Starts at 1 because zero has no inverse; its entries 63 and 0 are set just above.
            For y = 1 To BYTE_MASK
                Dim y1 As Byte = CByte(y)
                b = ByteSub(y1)
                m_fbsub(y) = b
                m_rbsub(CInt(b)) = CType(y, Byte)
            Next y

            'generate rcon
            b = 1
            ' Starts at 1 and doubles each step, reducing by 1B after 80, giving 01, 02, ..., 80,
            ' 1B, 36.
            For y = 0 To 29
                m_rco(y) = b
                b = xtime(b)
            Next y

            'generate tables of forward and reverse transformations
            For y = 0 To BYTE_MASK
                ' For S-box output s, the forward entry packs the column (2s, s, s, 3s). The
                ' reverse entry packs 0E, 09, 0D, 0B times the inverse S-box output. Either way,
                ' one lookup does SubBytes plus MixColumns or its inverse.
                b = m_fbsub(y)
                a(3) = CByte((b Xor xtime(b)))
                a(2) = b
                a(1) = b
                a(0) = xtime(b)
                m_ftable(y) = Pack(a)
                b = m_rbsub(y)
                a(3) = bmul(m_InCo(0), b)
                a(2) = bmul(m_InCo(1), b)
                a(1) = bmul(m_InCo(2), b)
                a(0) = bmul(m_InCo(3), b)
                m_rtable(y) = Pack(a)
            Next y
        End Sub

        ''' <summary>
        ''' Must follow gentables, because SubByte and InvMixCol read its tables; KEY must hold at
        ''' least 4 * nk bytes.
        ''' </summary>
        Public Sub gkey(ByVal nb As Integer,
                        ByVal nk As Integer,
                        ByVal [KEY]() As Byte)
            Dim y As Integer

            'key scheduler.
            'create expanded encryption key from raw key
            m_Nb = nb
            m_Nk = nk

            'now set Nr.  This is calculated from Nb and Nk
            If (m_Nb >= m_Nk) Then
                ' Nr is max(Nb, Nk) + 6, so Nb 4 with Nk 4, 6 or 8 gives 10, 12 or 14 rounds.
                m_Nr = (m_Nb + 6)
            Else
                m_Nr = (m_Nk + 6)
            End If

            Dim y2 As Integer
            Dim x As Integer

            y = 1
            Dim Disp1 As Integer
            Dim Disp2 As Integer

            ' ShiftRows offsets for rows 1 to 3 are 1, 2, 3 for blocks under 8 words and 1, 3, 4
            ' otherwise.
            If (m_Nb < 8) Then
                Disp1 = 2
                Disp2 = 3
            Else
                Disp1 = 3
                Disp2 = 4
            End If

            Dim j As Integer = 0
            ' For Nb 4 and column 0, m_fi gets 1, 2, 3 and m_ri gets 3, 2, 1: the columns that
            ' supply rows 1 to 3 when encrypting and when decrypting.
            For y2 = 0 To (nb - 1)
                m_fi(j) = CByte(((y2 + y) Mod nb))
                m_fi(j + 1) = CByte(((y2 + Disp1) Mod nb))
                m_fi(j + 2) = CByte(((y2 + Disp2) Mod nb))
                m_ri(j) = CByte((nb + y2 - y) Mod nb)
                m_ri(j + 1) = CByte((nb + y2 - Disp1) Mod nb)
                m_ri(j + 2) = CByte((nb + y2 - Disp2) Mod nb)
                j += 3
            Next y2

            ' Total schedule words: 4 * 11 = 44 for a 128-bit key, 52 for 192, 60 for 256.
            Dim y1 As Integer = (m_Nb * (m_Nr + 1))
            y2 = 0
            For y = 0 To (m_Nk - 1)
                ' The first Nk words are the raw key, four bytes each, in host order.
                m_fkey(y) = PackFrom(KEY, y2)
                y2 += 4
            Next y

            y2 = m_Nk
            x = 0
            Do While (y2 < y1)
                ' First word of each group: RotateLeft by 24 brings the next byte into the low
                ' position, which is the AES word rotation under this packing. The S-box and one
                ' round constant are then applied.
                m_fkey(y2) = (m_fkey(y2 - m_Nk) _
                              Xor SubByte(RotateLeft(m_fkey(y2 - 1), 24))) _
                             Xor m_rco(x)
                ' The other words of a group XOR the word Nk back with the previous word. The y6 <
                ' y1 checks stop at the schedule end, which for a 192-bit key falls inside the
                ' last group, since 52 is not a multiple of 6.
                If (m_Nk <= 6) Then
                    For y = 1 To (m_Nk - 1)
                        Dim y6 As Integer = y2 + y
                        If (y6 < y1) Then
                            m_fkey(y6) = (m_fkey(y6 - m_Nk) Xor m_fkey(y6 - 1))
                        End If
                    Next y
                Else

                    For y = 1 To 3
                        Dim y6 As Integer = y2 + y
                        If (y6 < y1) Then
                            m_fkey(y6) = (m_fkey(y6 - m_Nk) Xor m_fkey(y6 - 1))
                        End If
                    Next y
                    ' For 256-bit keys the fifth word of each group also passes through the S-box,
                    ' without rotation.
                    If ((y2 + 4S) < y1) Then
                        m_fkey(y2 + 4) = CType((m_fkey((y2 + 4) - m_Nk) _
                                                Xor SubByte(m_fkey(y2 + 3))), Integer)
                    End If
                    For y = 5 To (m_Nk - 1)
                        Dim y6 As Integer = y2 + y
                        If (y6 < y1) Then
                            m_fkey(y6) = (m_fkey(y6 - m_Nk) _
                                          Xor m_fkey(y6 - 1))
                        End If
                    Next y
                End If
                y2 += m_Nk
                x = x + 1
            Loop

            ' Now for the expanded decrypt key in reverse order.

            For y = 0 To (m_Nb - 1)
                ' Round keys are stored in reverse order, so the first encryption round key
                ' becomes the last decryption key; with 44 words, m_fkey(0..3) goes to
                ' m_rkey(40..43).
                m_rkey((y + y1) - nb) = m_fkey(y)
            Next y

            ' Middle round keys are reversed and passed through InvMixColumns, so decryption
            ' rounds keep the same lookup-then-XOR shape as encryption; m_fkey(4..7) lands in
            ' m_rkey(36..39).
            For y2 = nb To (y1 - m_Nb - 1) Step m_Nb
                Dim y3 As Integer = y1 - m_Nb - y2
                For x = 0 To (m_Nb - 1)
                    m_rkey(y3 + x) = InvMixCol(m_fkey(y2 + x))
                Next x
            Next y2
            ' The last encryption round key becomes the first decryption key, without
            ' InvMixColumns.
            For y = (y1 - m_Nb) To (y1 - 1)
                m_rkey(y - y1 + m_Nb) = m_fkey(y)
            Next y
        End Sub

        ''' <summary>
        ''' Rewrites 4 * Nb bytes of bBuffer at iOffset in place; gentables and gkey must have run
        ''' first. y indexes the next round-key word and advances Nb per round, and a has room for
        ''' up to eight columns.
        ''' </summary>
        Public Sub Encrypt(ByVal bBuffer() As Byte,
                           ByVal iOffset As Integer)

            'Encrypt a block of plain text
            Dim iPlaintOffset As Integer = iOffset
            Dim x, y As Integer
            'work register
            Dim tmp() As Integer
            Dim a() As Integer = New Integer(((8) - 1)) {}
            'AES state
            Dim z() As Integer
            For y2 As Integer = 0 To (m_Nb - 1)
                'Pack state from plaintext and add key

                a(y2) = PackFrom(bBuffer, iPlaintOffset)

                a(y2) = (a(y2) Xor m_fkey(y2))
                iPlaintOffset += 4
            Next y2
            y = m_Nb

            tmp = CType(a.Clone, Integer())

            For y4 As Integer = 1 To (m_Nr - 1)

                ' Rounds 1 to Nr-1 in AES

                x = 0
                'mix up state and key
                For y2 As Integer = 0 To (m_Nb - 1)
                    ' Byte 0 comes from the output column itself and bytes 1 to 3 from the columns
                    ' m_fi names (ShiftRows). Each is looked up in m_ftable, rotated into its row,
                    ' and XORed with the round key.
                    tmp(y2) = (m_fkey(y) Xor m_ftable(a(y2) _
                                                      And BYTE_MASK) _
                               Xor RotateLeft(m_ftable(RShift(a(CInt(m_fi(x))), 8) _
                                                       And BYTE_MASK), 8) _
                               Xor RotateLeft(m_ftable(RShift(a(CInt(m_fi(x + 1))), 16) _
                                                       And BYTE_MASK), 16) _
                               Xor RotateLeft(m_ftable(RShift(a(CInt(m_fi(x + 2))), 24) _
                                                       And BYTE_MASK), 24))
                    x = (x + 3)
                    y = (y + 1)
                Next y2
                ' Swaps references instead of copying: the new state becomes a, and the old array
                ' is reused as scratch.
                z = a
                a = tmp
                tmp = z
                'make copy of output for the next loop round
            Next y4
            '
            '    Last round of AES
            '
            x = 0
            'mix up state and key
            For y2 As Integer = 0 To (m_Nb - 1)

                ' The final round looks up plain S-box bytes, since AES has no MixColumns in its
                ' last round.
                tmp(y2) = (m_fkey(y) Xor m_fbsub(a(y2) _
                                                 And BYTE_MASK) _
                           Xor RotateLeft(m_fbsub(RShift(a(CInt(m_fi(x))), 8) _
                                                  And BYTE_MASK), 8) _
                           Xor RotateLeft(m_fbsub(RShift(a(CInt(m_fi(x + 1))), 16) _
                                                  And BYTE_MASK), 16) _
                           Xor RotateLeft(m_fbsub(RShift(a(CInt(m_fi(x + 2))), 24) _
                                                  And BYTE_MASK), 24))
                x = (x + 3)
                y = (y + 1)
            Next y2
            iPlaintOffset = iOffset
            'Unpack state into cipher text
            For y2 As Integer = 0 To (m_Nb - 1)

                ' Writes the output words back over the input block while zeroing both working
                ' arrays.
                UnpackFrom(tmp(y2), bBuffer, iPlaintOffset)
                a(y2) = 0
                'clean up stack
                iPlaintOffset += 4
                tmp(y2) = 0
                'clean up stack
            Next y2
        End Sub

        ''' <summary>
        ''' Mirrors Encrypt using m_rkey, m_rtable, m_ri and the inverse S-box. It needs the same
        ''' table and key setup and rewrites the block at iOffset in place.
        ''' </summary>
        Public Sub Decrypt(ByVal bBuffer() As Byte,
                           ByVal iOffset As Integer)

            'Decrypt a block of cipher text
            Dim iPlaintOffset As Integer = iOffset
            Dim x, y As Integer
            'work register
            Dim tmp() As Integer
            Dim a() As Integer = New Integer(((8) - 1)) {}
            'AES state
            Dim z() As Integer
            'Pack state from cipher text

            For y2 As Integer = 0 To (m_Nb - 1)
                a(y2) = PackFrom(bBuffer, iPlaintOffset)
                iPlaintOffset += 4

                a(y2) = (a(y2) Xor m_rkey(y2))
            Next y2
            y = m_Nb

            tmp = CType(a.Clone, Integer())

            For j As Integer = 1 To (m_Nr - 1)
                ' Rounds 1 to Nr-1 in AES
                x = 0

                For y2 As Integer = 0 To (m_Nb - 1)
                    tmp(y2) = (m_rkey(y) Xor m_rtable(a(y2) _
                                                      And BYTE_MASK) _
                               Xor RotateLeft(m_rtable(RShift(a(CInt(m_ri(x))), 8) _
                                                       And BYTE_MASK), 8) _
                               Xor RotateLeft(m_rtable(RShift(a(CInt(m_ri(x + 1))), 16) _
                                                       And BYTE_MASK), 16) _
                               Xor RotateLeft(m_rtable(RShift(a(CInt(m_ri(x + 2))), 24) _
                                                       And BYTE_MASK), 24))
                    x = (x + 3)
                    y = (y + 1)
                Next y2
                'make copy of output for the next loop round
                z = a
                a = tmp
                tmp = z
            Next j
            '
            '    Last round of AES
            '
            'mix up state and key
            x = 0

            For y2 As Integer = 0 To (m_Nb - 1)
                ' The last round uses only the inverse S-box, matching Encrypt's final step.
                tmp(y2) = (m_rkey(y) Xor m_rbsub(a(y2) _
                                                 And BYTE_MASK) _
                           Xor RotateLeft(m_rbsub(RShift(a(CInt(m_ri(x))), 8) _
                                                  And BYTE_MASK), 8) _
                           Xor RotateLeft(m_rbsub(RShift(a(CInt(m_ri(x + 1))), 16) _
                                                  And BYTE_MASK), 16) _
                           Xor RotateLeft(m_rbsub(RShift(a(CInt(m_ri(x + 2))), 24) _
                                                  And BYTE_MASK), 24))
                x = (x + 3)
                y = (y + 1)
            Next y2
            'Unpack state into plain text
            iPlaintOffset = iOffset

            For y2 As Integer = 0 To (m_Nb - 1)
                UnpackFrom(tmp(y2), bBuffer, iPlaintOffset)
                'clean up stack
                a(y2) = 0
                'clean up stack
                iPlaintOffset += 4
                tmp(y2) = 0
            Next y2
        End Sub

        ''' <summary>
        ''' Encrypts a 4-byte length prefix followed by the data. For example, 5 bytes with a
        ''' 16-byte key become 9 bytes, padded to one block. The result is Nothing if either
        ''' argument is Nothing.
        ''' </summary>
        Public Function EncryptData(ByVal bPlainDatas() As Byte,
                                    ByVal bKeyCodes() As Byte) As Byte()

            Dim bCipherDatas() As Byte = Nothing

            'If the source data is exist.
            If ((Not bPlainDatas Is Nothing) AndAlso (Not bKeyCodes Is Nothing)) Then
                'Ajust the length of key code byte.
                Dim iKeyLength As Integer = bKeyCodes.Length
                ' A 20-byte key is zero-padded to 24 and a 40-byte key is cut to 32. ReDim
                ' Preserve creates a new local array, so the caller's key array is not changed.
                If (iKeyLength <= KeyCodeLengthConstants.AES_128_BITS_BYTES) Then
                    iKeyLength = KeyCodeLengthConstants.AES_128_BITS_BYTES
                ElseIf (iKeyLength <= KeyCodeLengthConstants.AES_196_BITS_BYTES) Then
                    iKeyLength = KeyCodeLengthConstants.AES_196_BITS_BYTES
                Else
                    iKeyLength = KeyCodeLengthConstants.AES_256_BITS_BYTES
                End If
                If (iKeyLength <> bKeyCodes.Length) Then
                    ReDim Preserve bKeyCodes(iKeyLength - 1)
                End If
                Dim iDataLength As Integer = bPlainDatas.Length
                ' The prefix is written in host byte order; DecryptData reads it back the same
                ' way.
                Dim bBuffer() As Byte = BitConverter.GetBytes(iDataLength)
                ReDim Preserve bBuffer(iDataLength + 4 - 1)
                Array.Copy(bPlainDatas, 0, bBuffer, 4, iDataLength)
                bCipherDatas = EncryptECBData(bBuffer, bKeyCodes)
            End If

            Return bCipherDatas
        End Function

        ''' <summary>
        ''' Accepts only keys of exactly 16, 24 or 32 bytes; any other length, or a Nothing buffer,
        ''' gives Nothing.
        ''' </summary>
        Public Function EncryptECBData(ByVal bBuffer() As Byte,
                                       ByVal bKeyCodes() As Byte) As Byte()
            Dim bCipherDatas() As Byte = Nothing

            'If the key data is exist.
            If (Not bKeyCodes Is Nothing) Then
                Dim iKeyLength As Integer = bKeyCodes.Length

                'Only support 128, 192 and 256 bit encode key.
                Select Case iKeyLength
                    Case KeyCodeLengthConstants.AES_128_BITS_BYTES, KeyCodeLengthConstants.AES_196_BITS_BYTES, KeyCodeLengthConstants.AES_256_BITS_BYTES
                        'If the message is exist.
                        If (Not bBuffer Is Nothing) Then
                            ' Rounds the buffer up to a multiple of the key length. With a 16-byte
                            ' key, 20 bytes give Int(35 / 16) = 2 sectors, so 12 zero bytes are
                            ' appended to reach 32. An empty buffer gives 0.
                            Dim iSectorCount As Integer = CInt(Int(((bBuffer.Length + (iKeyLength - 1)) / iKeyLength)))
                            Dim iProcLength As Integer = (iKeyLength * iSectorCount)

                            'If the length of buffer is not equals to process length.
                            'Adjust the message length.
                            If (iProcLength <> bBuffer.Length) Then
                                ReDim Preserve bBuffer(iProcLength - 1)
                            End If

                            'Initialize tables of encrypt session.
                            gentables()
                            'Initialize tables of first session key code data.
                            gkey(4, (iKeyLength >> 2), bKeyCodes)

                            ' Tables and key schedule are rebuilt on every call, overwriting this
                            ' instance's state. Cloning keeps the caller's array from being
                            ' overwritten when no padding was needed.
                            bCipherDatas = bBuffer.Clone()
                            For i As Integer = 0 To (iProcLength - 1) Step iKeyLength
                                Encrypt(bCipherDatas, i)
                            Next i
                        End If
                End Select
            End If
            Return bCipherDatas
        End Function

        ''' <summary>
        ''' Fits the key as EncryptData does, decrypts, then reads the 4-byte length prefix. A
        ''' negative length, or one longer than the bytes after the prefix, gives Nothing instead of
        ''' an out-of-range copy.
        ''' </summary>
        Public Function DecryptData(ByVal bCipherDatas() As Byte,
                                    ByVal bKeyCodes() As Byte) As Byte()
            Dim bPlainDatas() As Byte = Nothing

            'If the source data is exist.
            If ((Not bCipherDatas Is Nothing) AndAlso (Not bKeyCodes Is Nothing)) Then
                'Ajust the length of key code byte.
                Dim iKeyLength As Integer = bKeyCodes.Length
                If (iKeyLength <= KeyCodeLengthConstants.AES_128_BITS_BYTES) Then
                    iKeyLength = KeyCodeLengthConstants.AES_128_BITS_BYTES
                ElseIf (iKeyLength <= KeyCodeLengthConstants.AES_196_BITS_BYTES) Then
                    iKeyLength = KeyCodeLengthConstants.AES_196_BITS_BYTES
                Else
                    iKeyLength = KeyCodeLengthConstants.AES_256_BITS_BYTES
                End If
                If (iKeyLength <> bKeyCodes.Length) Then
                    ReDim Preserve bKeyCodes(iKeyLength - 1)
                End If
                Dim bBuffer() As Byte = DecryptECBData(bCipherDatas, bKeyCodes)
                Dim iDataLength As Integer = BitConverter.ToInt32(bBuffer, 0)
                If ((iDataLength >= 0) AndAlso (iDataLength <= (bBuffer.Length - 4))) Then
                    bPlainDatas = New Byte((iDataLength) - 1) {}
                    Array.Copy(bBuffer, 4, bPlainDatas, 0, iDataLength)
                End If
            End If

            Return bPlainDatas
        End Function

        ''' <summary>
        ''' Same key-length rule, padding and per-call rebuild of tables and key as EncryptECBData,
        ''' with Decrypt run on each stride; a Nothing buffer or unsupported key length gives
        ''' Nothing.
        ''' </summary>
        Public Function DecryptECBData(ByVal bBuffer() As Byte,
                                       ByVal bKeyCodes() As Byte) As Byte()
            Dim bPlainDatas() As Byte = Nothing

            'If the key data is exist.
            If (Not bKeyCodes Is Nothing) Then
                Dim iKeyLength As Integer = bKeyCodes.Length

                'Only support 128, 192 and 256 bit encode key.
                Select Case iKeyLength
                    Case KeyCodeLengthConstants.AES_128_BITS_BYTES, KeyCodeLengthConstants.AES_196_BITS_BYTES, KeyCodeLengthConstants.AES_256_BITS_BYTES
                        Dim iProcLength As Integer
                        If (Not bBuffer Is Nothing) Then
                            Dim iSectorCount As Integer = CInt(Int(((bBuffer.Length + (iKeyLength - 1)) / iKeyLength)))
                            iProcLength = (iKeyLength * iSectorCount)

                            'If the length of buffer is not equals to process length.
                            'Adjust the message length.
                            If (iProcLength <> bBuffer.Length) Then
                                ReDim Preserve bBuffer(iProcLength - 1)
                            End If

                            'Initialize tables of decrypt session.
                            gentables()
                            'Initialize tables of first session key code data.
                            gkey(4, (iKeyLength >> 2), bKeyCodes)

                            bPlainDatas = bBuffer.Clone()
                            For i As Integer = 0 To (iProcLength - 1) Step iKeyLength
                                Decrypt(bPlainDatas, i)
                            Next i
                        Else
                            iProcLength = iKeyLength
                            ReDim bBuffer(iProcLength - 1)
                        End If
                End Select
            End If

            Return bPlainDatas
        End Function

    End Class

End Namespace
