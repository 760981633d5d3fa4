Imports System.Windows.Forms
Imports CYTEREN.UHF
Imports Xunit

''' <summary>NumberFilterBox, the SDK's control for picking a range of a number's digits, on a form.</summary>
Public Class NumberFilterBoxTests

    <Fact>
    Public Sub ABoxOnAFormShowsTheNumberAndSelectsARange()
        Using form As New Form() With {.StartPosition = FormStartPosition.Manual}, box As New NumberFilterBox()
            form.Controls.Add(box)
            form.Show()
            Application.DoEvents()
            box.MaxLength = 24
            box.Number = "E20012345678ABCDEF012345"
            box.SelectStart = 4
            box.SelectLength = 8
            Application.DoEvents()

            Assert.True(box.Visible)
            Assert.Equal(4, box.SelectStart)
            Assert.Equal(8, box.SelectLength)
        End Using
    End Sub

End Class
