Namespace CYTEREN.UHF
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NumberFilterBox
    Inherits System.Windows.Forms.UserControl

    'UserControl은 구성 요소 목록을 정리하는 Dispose를 재정의합니다.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NumberFilterBox))
        Me.labTen = New System.Windows.Forms.Label()
        Me.labOne = New System.Windows.Forms.Label()
        Me.labNumber = New System.Windows.Forms.Label()
        Me.picLeft = New System.Windows.Forms.PictureBox()
        Me.picRight = New System.Windows.Forms.PictureBox()
        Me.labSelNumber = New System.Windows.Forms.Label()
        CType(Me.picLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labTen
        '
        Me.labTen.AutoSize = True
        Me.labTen.BackColor = System.Drawing.SystemColors.Control
        Me.labTen.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labTen.Location = New System.Drawing.Point(36, 0)
        Me.labTen.Name = "labTen"
        Me.labTen.Size = New System.Drawing.Size(176, 16)
        Me.labTen.TabIndex = 0
        Me.labTen.Text = "0         1         2"
        '
        'labOne
        '
        Me.labOne.AutoSize = True
        Me.labOne.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labOne.Location = New System.Drawing.Point(36, 15)
        Me.labOne.Name = "labOne"
        Me.labOne.Size = New System.Drawing.Size(176, 16)
        Me.labOne.TabIndex = 1
        Me.labOne.Text = "012345678901234567890"
        '
        'labNumber
        '
        Me.labNumber.AutoSize = True
        Me.labNumber.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labNumber.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.labNumber.Location = New System.Drawing.Point(36, 29)
        Me.labNumber.Name = "labNumber"
        Me.labNumber.Size = New System.Drawing.Size(176, 16)
        Me.labNumber.TabIndex = 2
        Me.labNumber.Text = "012345678901234567890"
        '
        'picLeft
        '
        Me.picLeft.Image = CType(resources.GetObject("picLeft.Image"), System.Drawing.Image)
        Me.picLeft.Location = New System.Drawing.Point(3, 12)
        Me.picLeft.Name = "picLeft"
        Me.picLeft.Size = New System.Drawing.Size(16, 32)
        Me.picLeft.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLeft.TabIndex = 3
        Me.picLeft.TabStop = False
        '
        'picRight
        '
        Me.picRight.Image = CType(resources.GetObject("picRight.Image"), System.Drawing.Image)
        Me.picRight.Location = New System.Drawing.Point(249, 12)
        Me.picRight.Name = "picRight"
        Me.picRight.Size = New System.Drawing.Size(16, 32)
        Me.picRight.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picRight.TabIndex = 4
        Me.picRight.TabStop = False
        '
        'labSelNumber
        '
        Me.labSelNumber.AutoSize = True
        Me.labSelNumber.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labSelNumber.ForeColor = System.Drawing.Color.Blue
        Me.labSelNumber.Location = New System.Drawing.Point(36, 29)
        Me.labSelNumber.Name = "labSelNumber"
        Me.labSelNumber.Size = New System.Drawing.Size(176, 16)
        Me.labSelNumber.TabIndex = 5
        Me.labSelNumber.Text = "012345678901234567890"
        '
        'NumberFilterBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(10.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.picLeft)
        Me.Controls.Add(Me.picRight)
        Me.Controls.Add(Me.labSelNumber)
        Me.Controls.Add(Me.labTen)
        Me.Controls.Add(Me.labNumber)
        Me.Controls.Add(Me.labOne)
        Me.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
        Me.Name = "NumberFilterBox"
        Me.Size = New System.Drawing.Size(268, 47)
        CType(Me.picLeft, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents labTen As System.Windows.Forms.Label
    Friend WithEvents labOne As System.Windows.Forms.Label
    Friend WithEvents labNumber As System.Windows.Forms.Label
    Friend WithEvents picLeft As System.Windows.Forms.PictureBox
    Friend WithEvents picRight As System.Windows.Forms.PictureBox
    Friend WithEvents labSelNumber As System.Windows.Forms.Label

End Class
End Namespace
