' Holds one tag read: reader device, read index, signal strength, carrier frequency, antenna, EPC
' bytes, optional TID bytes and optional bank data, all fixed at construction. Parse splits a
' single byte stream or hex string into an EPC part and a trailing TID part. It then builds the
' object, optionally as a caller-supplied subtype created through the eight-argument constructor.
' The shorter constructors fill unknown fields with -1, Integer.MinValue or 0, values that the
' IsVaild properties reject. EPCInfo and TIDInfo are built from the raw arrays on first access and
' cached.
Imports CYTEREN.UHF
Imports CYTEREN.UHF.Gen2

Namespace CYTEREN.UHF

<DebuggerDisplay("EPC: {EPCHex}, TID: {TIDHex}")> _
<DebuggerNonUserCode()> _
Public Class TagInfo

  Public ReadOnly DeviceID As Integer
  Public ReadOnly Index As Integer
  Public ReadOnly EPCs() As Byte
  Private m_oEPCInfo As Gen2.EPCInfo
  Public ReadOnly TIDs() As Byte
  Private m_oTIDInfo As Gen2.TIDInfo
  Public ReadOnly Antenna As Integer
  Public ReadOnly RSSI As Integer
  Public ReadOnly FrequencyKHz As Integer
  Public ReadOnly IsXEPCWithTID As Boolean
  Public ReadOnly Data As TagData

  ''' <summary>
  ''' Free slot for caller-attached data; nothing in this class reads it.
  ''' </summary>
  Public Tag As Object

  Public ReadOnly Property FrequencyMHz() As Double
    Get
      ' Non-positive values, such as the 0 placeholder, are returned unchanged; otherwise 915250
      ' kHz gives 915.25.
      Dim dRet As Double = FrequencyKHz

      If dRet > 0 Then
        dRet = dRet / 1000
      End If

      Return dRet
    End Get
  End Property

  Public ReadOnly Property EPCHex() As String
    Get
      Dim szRet As String = Nothing

      ' Reading EPCInfo here creates and caches the parsed object on first use, so m_oEPCInfo is
      ' filled before it is dereferenced.
      If Me.EPCInfo IsNot Nothing Then
        szRet = m_oEPCInfo.QueryEPC
      End If

      Return szRet
    End Get
  End Property

  Public ReadOnly Property XEPCHex() As String
    Get
      Dim szRet As String = Nothing

      If Me.EPCInfo IsNot Nothing Then
        szRet = m_oEPCInfo.QueryEPC
        ' TID hex is appended only when Parse found trailing TID bytes, giving the EPC hex
        ' followed directly by the TID hex with no separator.
        If Me.IsXEPCWithTID Then
          szRet &= Me.TIDHex
        End If
      End If

      Return szRet
    End Get
  End Property

  Public ReadOnly Property EPCInfo() As Gen2.EPCInfo
    Get
      If m_oEPCInfo Is Nothing Then
        If EPCs IsNot Nothing Then
          m_oEPCInfo = New Gen2.EPCInfo(Me.EPCs)
        End If
      End If

      Return m_oEPCInfo
    End Get
  End Property

  Public ReadOnly Property TIDHex() As String
    Get
      Dim szRet As String = Nothing

      If TIDs IsNot Nothing Then
        szRet = BitConverter.ToString(TIDs).Replace("-", "")
      End If

      Return szRet
    End Get
  End Property

  Public ReadOnly Property TIDInfo() As Gen2.TIDInfo
    Get
      If m_oTIDInfo Is Nothing Then
        If TIDs IsNot Nothing Then
          m_oTIDInfo = New Gen2.TIDInfo(Me.TIDs)
        End If
      End If

      Return m_oTIDInfo
    End Get
  End Property

  ''' <summary>
  ''' The constructors that omit the device ID store -1, which falls outside 0 to 255 and so reads
  ''' as invalid.
  ''' </summary>
  Public ReadOnly Property IsVaildDeviceID() As Boolean
    Get
      Dim bRet As Boolean

      Select Case Me.DeviceID
        Case 0 To 255
          bRet = True
      End Select

      Return bRet
    End Get
  End Property

  Public ReadOnly Property IsVaildRSSI() As Boolean
    Get
      Dim bRet As Boolean

      ' Integer.MinValue, the placeholder used when no RSSI is known, falls outside -128 to 127.
      Select Case Me.RSSI
        Case -128 To 127
          bRet = True
      End Select

      Return bRet
    End Get
  End Property

  Public ReadOnly Property IsVaildFrequency() As Boolean
    Get
      Return (Me.FrequencyKHz > 0)
    End Get
  End Property

  Public ReadOnly Property IsVaildAntenna() As Boolean
    Get
      Dim bRet As Boolean

      Select Case Me.Antenna
        Case 0 To 255
          bRet = True
      End Select

      Return bRet
    End Get
  End Property

  ''' <summary>
  ''' Primary constructor that every other overload forwards to; the arrays are stored as given, not
  ''' copied.
  ''' </summary>
  Public Sub New( _
    ByVal iDeviceID As Integer, _
    ByVal iIndex As Integer, _
    ByVal iRSSI As Integer, _
    ByVal iFrequencyKHz As Integer, _
    ByVal bIsXEPCWithTID As Boolean, _
    ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, _
    ByVal oData As TagData, _
    ByVal iAntenna As Integer _
  )
    Me.DeviceID = iDeviceID
    Me.Index = iIndex
    Me.RSSI = iRSSI
    Me.FrequencyKHz = iFrequencyKHz
    Me.EPCs = bEPCs
    Me.TIDs = bTIDs
    Me.Antenna = iAntenna
    Me.IsXEPCWithTID = bIsXEPCWithTID
    Me.Data = oData
  End Sub

  Public Sub New( _
    ByVal iDeviceID As Integer, _
    ByVal iIndex As Integer, _
    ByVal iRSSI As Integer, _
    ByVal iFrequencyKHz As Integer, _
    ByVal bIsXEPCWithTID As Boolean, _
    ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, _
    ByVal iAntenna As Integer _
  )
    Me.New(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, Nothing, iAntenna)
  End Sub

  Public Sub New( _
    ByVal iDeviceID As Integer, _
    ByVal iIndex As Integer, _
    ByVal iRSSI As Integer, _
    ByVal iFrequencyKHz As Integer, _
    ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, _
    ByVal iAntenna As Integer _
  )
    Me.New(iDeviceID, iIndex, iRSSI, iFrequencyKHz, False, bEPCs, bTIDs, Nothing, iAntenna)
  End Sub

  Public Sub New( _
    ByVal iIndex As Integer, _
    ByVal iRSSI As Integer, _
    ByVal iFrequencyKHz As Integer, _
    ByVal bEPCs() As Byte, _
    ByVal oData As TagData, _
    ByVal iAntenna As Integer _
  )
    Me.New(-1, iIndex, iRSSI, iFrequencyKHz, False, bEPCs, Nothing, oData, iAntenna)
  End Sub

  Public Sub New( _
    ByVal iIndex As Integer, _
    ByVal iRSSI As Integer, _
    ByVal iFrequencyKHz As Integer, _
    ByVal bEPCs() As Byte, _
    ByVal iAntenna As Integer _
  )
    Me.New(-1, iIndex, iRSSI, iFrequencyKHz, False, bEPCs, Nothing, Nothing, iAntenna)
  End Sub

  Public Sub New( _
    ByVal iDeviceID As Integer, _
    ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, _
    ByVal oData As TagData, _
    ByVal iAntenna As Integer _
  )
    ' Overloads without measurement data mark index -1, RSSI Integer.MinValue and frequency 0 as
    ' unknown.
    Me.New(iDeviceID, -1, Integer.MinValue, 0, False, bEPCs, bTIDs, oData, iAntenna)
  End Sub

  Public Sub New( _
    ByVal iDeviceID As Integer, _
    ByVal bEPCs() As Byte, ByVal bTIDs() As Byte, _
    ByVal iAntenna As Integer _
  )
    Me.New(iDeviceID, -1, Integer.MinValue, 0, False, bEPCs, bTIDs, Nothing, iAntenna)
  End Sub

  Public Shared Function Parse(ByVal bXEPCs() As Byte, ByVal oNewTagType As System.Type) As TagInfo
    Dim oTagInfo As TagInfo = Nothing
    Dim iXEPCsLength As Integer
    Dim bIsXEPCWithTID As Boolean
    Dim bTIDs() As Byte = Nothing
    Dim iEPCsLength As Integer
    Dim iTIDsLength As Integer

    If bXEPCs IsNot Nothing Then
      iXEPCsLength = bXEPCs.Length
    End If

    ' Only non-empty, even-length input is parsed; Nothing, a single byte or an odd length falls
    ' through, and the method returns Nothing.
    If iXEPCsLength >= 2 AndAlso (iXEPCsLength And 1) = 0 Then
      ' The length Gen2.GetPCEPCByteLength returns for the first byte fixes the EPC part, and any
      ' bytes past it are TID. For example, 16 bytes with a returned length of 12 give a 4-byte
      ' TID from offsets 12 to 15.
      iEPCsLength = Gen2.GetPCEPCByteLength(bXEPCs(0))
      If iXEPCsLength > iEPCsLength Then
        bIsXEPCWithTID = True
        iTIDsLength = iXEPCsLength - iEPCsLength
        bTIDs = New Byte(iTIDsLength - 1) {}
        Array.Copy(bXEPCs, iEPCsLength, bTIDs, 0, iTIDsLength)
        ' ReDim Preserve binds a new, shorter array to the local parameter, so the caller's array
        ' is left whole.
        ReDim Preserve bXEPCs(iEPCsLength - 1)
      End If

      If (oNewTagType IsNot Nothing) Then
        Try
          ' The argument list must match the eight-parameter constructor order. If the type lacks
          ' that constructor, throws, or is not a TagInfo, the exception is swallowed and a plain
          ' TagInfo is built below.
          oTagInfo = CType(Activator.CreateInstance(oNewTagType, _
            New Object() {-1, -1, Integer.MinValue, 0, bIsXEPCWithTID, bXEPCs, bTIDs, -1} _
          ), TagInfo)
        Catch oEx As Exception
          oTagInfo = Nothing
        End Try
      End If

      If (oTagInfo Is Nothing) Then
        oTagInfo = New TagInfo(-1, -1, Integer.MinValue, 0, bIsXEPCWithTID, bXEPCs, bTIDs, -1)
      End If
    End If

    Return oTagInfo
  End Function

  Public Shared Function Parse(ByVal bXEPCs() As Byte) As TagInfo
    Return Parse(bXEPCs, Nothing)
  End Function

  Public Shared Function Parse(ByVal szXEPC As String, ByVal oNewTagType As System.Type) As TagInfo
    Return Parse(modByte.HexToBytes(szXEPC), oNewTagType)
  End Function

  Public Shared Function Parse(ByVal szXEPC As String) As TagInfo
    Return Parse(modByte.HexToBytes(szXEPC), Nothing)
  End Function

  Public Overrides Function ToString() As String
    Dim szRet As String = Nothing

    If EPCs IsNot Nothing Then
      szRet = Me.EPCHex
    End If

    ' The result is "EPC, TID", either part alone, or the base type name when both arrays are
    ' Nothing.
    If TIDs IsNot Nothing Then
      If szRet IsNot Nothing Then
        szRet &= ", "
      End If
      szRet &= Me.TIDHex
    End If

    If (szRet Is Nothing) Then
      szRet = MyBase.ToString()
    End If

    Return szRet
  End Function

End Class

End Namespace
