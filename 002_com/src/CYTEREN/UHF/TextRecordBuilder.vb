' Accumulates fields into one delimited line, adding a delimiter only between non-empty fields, so
' the record never starts with a delimiter or holds empty fields.
Namespace CYTEREN.UHF

Friend Class TextRecordBuilder

  Public ReadOnly TextBuilder As New System.Text.StringBuilder
  Public ReadOnly FieldDelimiter As String

  Public Sub New(ByVal szFieldDelimiter As String)
    If (szFieldDelimiter Is Nothing) Then
      szFieldDelimiter = ", "
    End If
    Me.FieldDelimiter = szFieldDelimiter
  End Sub

  Public Sub Append(ByVal ParamArray szFieldTexts() As String)
    If (szFieldTexts IsNot Nothing) Then
      For I As Integer = 0 To szFieldTexts.Length - 1
        ' StringBuilder.Append with a Nothing string adds nothing, so Nothing parts are harmless
        ' here.
        Me.TextBuilder.Append(szFieldTexts(I))
      Next
    End If
  End Sub

  Public Sub AppendNewField()
    With Me.TextBuilder
      If .Length > 0 Then
        .Append(Me.FieldDelimiter)
      End If
    End With
  End Sub

  Public Sub AppendNewField(ByVal ParamArray szFieldTexts() As String)
    Dim iTextLength As Integer = 0

    If (szFieldTexts IsNot Nothing) Then
      For I As Integer = 0 To szFieldTexts.Length - 1
        If (szFieldTexts(I) IsNot Nothing) Then
          iTextLength += szFieldTexts(I).Length
        End If
      Next
    End If

    ' A field whose parts are all Nothing or empty is skipped entirely. For example, "A", then
    ' ("", Nothing), then ("B", "C") builds "A, BC".
    If iTextLength > 0 Then
      Me.AppendNewField()
      Me.Append(szFieldTexts)
    End If
  End Sub

  Public Overrides Function ToString() As String
    Return Me.TextBuilder.ToString()
  End Function

End Class

End Namespace
