' Holds one UHF channel, a frequency in MHz and a signed RSSI threshold, and converts it to and
' from a 3-byte kHz byte form. The constructor truncates the frequency to six decimals and clamps
' the threshold to -128..127, and the byte helpers rely on that range. CreateFromBytes parses
' buffers and the ToBytes overloads build them; register data is little-endian and other data is
' big-endian.
Namespace CYTEREN.UHF
<System.Diagnostics.DebuggerDisplay("FrequencyMHz: {FrequencyMHz}, RSSI: {RSSIThreshHold}")> _
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class UHFFrequency

    ''' <summary>
    ''' Reads a byte as two's-complement, so &amp;HB0 (176) Or &amp;HFFFFFF80 gives -80.
    ''' </summary>
    Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer
        Dim iValue As Integer = bValue

        If iValue > 127 Then iValue = iValue Or &HFFFFFF80
        Return iValue
    End Function
	
	''' <summary>
	''' Adds 256 to negatives so CByte keeps the bit pattern, e.g. -80 becomes 176; values outside
	''' -128..255 throw inside CByte, the error is printed and 0 is returned.
	''' </summary>
	Private Shared Function IntegerToSByte(iValue As Integer) As Byte
        If iValue < 0 Then iValue = iValue + 256

        Try
            IntegerToSByte = CByte(iValue)
        Catch ex As Exception
            Debug.Print("IntegerToSByte - " & ex.ToString)
        End Try
    End Function
	
'#######################################################################################

    Public Const MinimumMHz As Double = 840
    Public Const MaximumMHz As Double = 960

    Public ReadOnly FrequencyMHz As Double
    Public ReadOnly RSSIThreshHold As Integer

'#######################################################################################
	
#Region "Constructors"
    Public Sub New( _
                ByVal dblFrequencyMHz As Double, _
                ByVal iRSSIThreshHold As Integer _
                )
			
        ' Truncates rather than rounds to six decimals, e.g. 915.2500009 becomes 915.25.
        dblFrequencyMHz = Int(dblFrequencyMHz * 1000000) / 1000000

        FrequencyMHz = dblFrequencyMHz

        ' Clamps to the signed-byte range so the value always fits one byte; 200 becomes 127.
        If iRSSIThreshHold > 127 Then
            iRSSIThreshHold = 127
        ElseIf iRSSIThreshHold < -128 Then
            iRSSIThreshHold = -128
        End If

        RSSIThreshHold = iRSSIThreshHold
    End Sub

#End Region

#Region "Public Methods"
	Public Function RSSIThreshHoldToByte() As Byte
		Return IntegerToSByte(RSSIThreshHold)
	End Function

    ''' <summary>
    ''' Reads three bytes at iOffset as a kHz count; register data has its most significant byte at
    ''' iOffset+2, other data at iOffset. The big-endian bytes 0D F7 32 give 915250 kHz, i.e. 915.25
    ''' MHz.
    ''' </summary>
    Public Shared Function CreateFromBytes(
                ByVal bIsFromRegister As Boolean,
                ByVal iRSSIThreshHold As Integer,
                ByVal bBuffer() As Byte,
                ByVal iOffset As Integer
                ) As UHFFrequency

        Dim dblFrequencyMHz As Double

        Dim iFrequencyKHz As Integer = 0
        Dim iIndex As Integer
        

        If bIsFromRegister Then

            For iIndex = 2 To 0 Step -1
                iFrequencyKHz = (iFrequencyKHz << 8) Or bBuffer(iOffset + iIndex)
            Next
        Else

            For iIndex = 0 To 2
                iFrequencyKHz = (iFrequencyKHz << 8) Or bBuffer(iOffset + iIndex)
            Next
        End If

        dblFrequencyMHz = iFrequencyKHz / 1000

        Return New UHFFrequency(dblFrequencyMHz, iRSSIThreshHold)
    End Function

    ''' <summary>
    ''' Takes the threshold from the signed byte at iOffset+3, so the buffer must reach that index.
    ''' </summary>
    Public Shared Function CreateFromBytes(ByVal bIsFromRegister As Boolean, ByVal bBuffer() As Byte, ByVal iOffset As Integer) As UHFFrequency

        Dim iRSSIThreshHold As Integer

        iRSSIThreshHold = SByteToInteger(bBuffer(iOffset + 3))

        Return CreateFromBytes(bIsFromRegister, iRSSIThreshHold, bBuffer, iOffset)
    End Function
	#End Region
	#Region "Non Public Methods"
    ''' <summary>
    ''' Yields three frequency bytes, then the threshold at index 3 when asked. The profile ID goes
    ''' at index 4 only for register data with an ID in 0..255, and that case also forces the
    ''' threshold in; callers pass -1 for no profile.
    ''' </summary>
    Private Function ToBytes(
                ByVal bIsBigEndian As Boolean,
                ByVal bIsForRegister As Boolean,
                ByVal bIsWithRSSIThreshHold As Boolean,
                ByVal iProfileID As Integer
                ) As Byte()
        Dim bData() As Byte = Nothing

        Try

            Dim iFrequencyKHz As Integer

            Dim iIndex As Integer

            Dim bIsWithProfileID As Boolean = False
            Dim bProfileID As UHFFrequencyList.FrequencyProfileIDConstants

            Select Case iProfileID
                Case 0 To 255
                    bProfileID = iProfileID
                    bIsWithProfileID = True
            End Select

            If (bIsForRegister AndAlso bIsWithProfileID) Then

                ReDim bData(4)

                bIsWithRSSIThreshHold = True

                bData(4) = bProfileID
                bData(3) = IntegerToSbyte(RSSIThreshHold)
            Else
                If bIsWithRSSIThreshHold Then
                    ReDim bData(3)

                    bData(3) = IntegerToSByte(RSSIThreshHold)
                Else
                    ReDim bData(2)
                End If
            End If

            ' CInt rounds to the nearest kHz, and only the low 24 bits are written.
            iFrequencyKHz = CInt(Me.FrequencyMHz * 1000)

            If (bIsForRegister AndAlso Not bIsBigEndian) Then
                For iIndex = &H0I To 2
                    bData(iIndex) = iFrequencyKHz And &HFFI
                    iFrequencyKHz = iFrequencyKHz >> 8
                Next
            Else
                For iIndex = 2 To 0 Step -1
                    bData(iIndex) = iFrequencyKHz And &HFFI
                    iFrequencyKHz = iFrequencyKHz >> 8
                Next
            End If
        Catch ex As Exception
        End Try

        Return bData
    End Function
    Private Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsWithRSSIThreshHold As Boolean, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Byte()
        Return ToBytes(Not bIsForRegister, bIsForRegister, bIsWithRSSIThreshHold, bProfileID)
	End Function

	#End Region

	#Region "Public Methods 2"
    ''' <summary>
    ''' Register form, little-endian: 915.25 MHz, threshold -80 and profile 1 give 32 F7 0D B0 01.
    ''' </summary>
    Public Function ToBytes(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Byte()
        Return Me.ToBytes(False, True, True, bProfileID)
    End Function

    ''' <summary>
    ''' Byte order follows the register flag, little-endian when True; the threshold byte is always
    ''' included and no profile is added.
    ''' </summary>
    Public Function ToBytes(ByVal bIsForRegister As Boolean) As Byte()
        Return Me.ToBytes(Not bIsForRegister, bIsForRegister, True, -1)
    End Function

    Public Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsWithRSSIThreshHold As Boolean) As Byte()
        Return Me.ToBytes(Not bIsForRegister, bIsForRegister, bIsWithRSSIThreshHold, -1)
    End Function

#End Region

End Class
End Namespace
