' Wraps one block of tag memory as a byte array, tagged with the memory bank it came from, built
' either from raw bytes or from a string. The Hex and Text properties render those bytes with a
' chosen delimiter or encoding. ToString picks text when every byte is printable and hex
' otherwise. A Nothing array is kept as is, so Length gives 0 and the rendering properties give
' Nothing.
Namespace CYTEREN.UHF

<DebuggerDisplay("Type: {DataType}, Data: {ToString()}")> _
<DebuggerNonUserCode()> _
Public Class TagData

  Public Enum DataTypeConstants
    Reserved = 0
    EPC = 1
    TID = 2
    User = 3
  End Enum
  
  Public ReadOnly DataType As DataTypeConstants
  Public ReadOnly Datas() As Byte

  Public Sub New(ByVal iDataType As DataTypeConstants, ByVal bDatas() As Byte)
    DataType = iDataType
    Datas = bDatas
  End Sub

  Public Sub New(ByVal iDataType As DataTypeConstants, ByVal szText As String)
    Me.New(iDataType, GetBytes(szText))
  End Sub

  ''' <summary>
  ''' A Nothing string gives a Nothing array rather than an empty one, so Length reports 0 and Hex
  ''' and Text return Nothing.
  ''' </summary>
  Private Shared Function GetBytes(ByVal szText As String) As Byte()
    Dim bRet() As Byte = Nothing

    If szText IsNot Nothing Then
      bRet = System.Text.ASCIIEncoding.Default.GetBytes(szText)
    End If

    Return bRet
  End Function

  Public ReadOnly Property Length() As Integer
    Get
      Dim iRet As Integer = 0

      If Datas IsNot Nothing Then
        iRet = Datas.Length
      End If

      Return iRet
    End Get
  End Property

  Public ReadOnly Property Hex(ByVal szDelimiter As String) As String
    Get
      Dim szRet As String = Nothing

      If Datas IsNot Nothing Then
        ' BitConverter yields dash-separated pairs such as "48-69"; each dash is swapped for the
        ' delimiter, and a Nothing delimiter removes them, giving "4869".
        szRet = BitConverter.ToString(Datas).Replace("-", szDelimiter)
      End If

      Return szRet
    End Get
  End Property

  Public ReadOnly Property Hex() As String
    Get
      Return Me.Hex(Nothing)
    End Get
  End Property

  Public ReadOnly Property Text(ByVal oEncoding As System.Text.Encoding) As String
    Get
      Dim szRet As String = Nothing

      If Datas IsNot Nothing Then
        szRet = oEncoding.GetString(Datas)
      End If

      Return szRet
    End Get
  End Property

  Public ReadOnly Property Text() As String
    Get
      Return Me.Text(System.Text.Encoding.Default)
    End Get
  End Property

  Public Overrides Function ToString() As String
    Dim szRet As String = MyBase.ToString
    Dim bASCII As Boolean

    If Datas IsNot Nothing Then
      With Datas
        bASCII = False

        ' Every byte must lie in 32 to 127 for text output. An empty array skips the loop, leaves
        ' bASCII False and renders as an empty hex string. For example, {72, 105} gives "Hi" and
        ' {72, 0} gives "4800".
        For I As Integer = 0 To Datas.Length - 1
          Select Case Datas(I)
            Case 32 To 127
              bASCII = True
            Case Else
              bASCII = False
              Exit For
          End Select
        Next

        If bASCII Then
          szRet = Me.Text
        Else
          szRet = Me.Hex
        End If
      End With
    End If

    Return szRet
  End Function

End Class

End Namespace
