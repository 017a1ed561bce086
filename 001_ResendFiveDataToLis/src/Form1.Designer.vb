<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.TextBoxDocNum = New System.Windows.Forms.TextBox()
        Me.LabelDocNum = New System.Windows.Forms.Label()
        Me.ButtonResend = New System.Windows.Forms.Button()
        Me.ComboBoxStatus = New System.Windows.Forms.ComboBox()
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.CheckBoxIsTest = New System.Windows.Forms.CheckBox()
        Me.LabelLineId = New System.Windows.Forms.Label()
        Me.TextBoxLineID = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(12, 85)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(406, 307)
        Me.RichTextBox1.TabIndex = 0
        Me.RichTextBox1.Text = ""
        '
        'TextBoxDocNum
        '
        Me.TextBoxDocNum.Location = New System.Drawing.Point(67, 10)
        Me.TextBoxDocNum.Name = "TextBoxDocNum"
        Me.TextBoxDocNum.Size = New System.Drawing.Size(100, 21)
        Me.TextBoxDocNum.TabIndex = 1
        '
        'LabelDocNum
        '
        Me.LabelDocNum.AutoSize = True
        Me.LabelDocNum.Location = New System.Drawing.Point(10, 13)
        Me.LabelDocNum.Name = "LabelDocNum"
        Me.LabelDocNum.Size = New System.Drawing.Size(53, 12)
        Me.LabelDocNum.TabIndex = 2
        Me.LabelDocNum.Text = "装箱单号"
        '
        'ButtonResend
        '
        Me.ButtonResend.Location = New System.Drawing.Point(343, 10)
        Me.ButtonResend.Name = "ButtonResend"
        Me.ButtonResend.Size = New System.Drawing.Size(75, 23)
        Me.ButtonResend.TabIndex = 3
        Me.ButtonResend.Text = "重发"
        Me.ButtonResend.UseVisualStyleBackColor = True
        '
        'ComboBoxStatus
        '
        Me.ComboBoxStatus.FormattingEnabled = True
        Me.ComboBoxStatus.Location = New System.Drawing.Point(216, 10)
        Me.ComboBoxStatus.Name = "ComboBoxStatus"
        Me.ComboBoxStatus.Size = New System.Drawing.Size(121, 20)
        Me.ComboBoxStatus.TabIndex = 4
        '
        'LabelStatus
        '
        Me.LabelStatus.AutoSize = True
        Me.LabelStatus.Location = New System.Drawing.Point(174, 13)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(29, 12)
        Me.LabelStatus.TabIndex = 5
        Me.LabelStatus.Text = "状态"
        '
        'CheckBoxIsTest
        '
        Me.CheckBoxIsTest.AutoSize = True
        Me.CheckBoxIsTest.Location = New System.Drawing.Point(425, 13)
        Me.CheckBoxIsTest.Name = "CheckBoxIsTest"
        Me.CheckBoxIsTest.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxIsTest.TabIndex = 6
        Me.CheckBoxIsTest.Text = "测试环境"
        Me.CheckBoxIsTest.UseVisualStyleBackColor = True
        '
        'LabelLineId
        '
        Me.LabelLineId.AutoSize = True
        Me.LabelLineId.Location = New System.Drawing.Point(12, 50)
        Me.LabelLineId.Name = "LabelLineId"
        Me.LabelLineId.Size = New System.Drawing.Size(29, 12)
        Me.LabelLineId.TabIndex = 7
        Me.LabelLineId.Text = "行ID"
        '
        'TextBoxLineID
        '
        Me.TextBoxLineID.Enabled = False
        Me.TextBoxLineID.Location = New System.Drawing.Point(67, 47)
        Me.TextBoxLineID.Name = "TextBoxLineID"
        Me.TextBoxLineID.Size = New System.Drawing.Size(100, 21)
        Me.TextBoxLineID.TabIndex = 8
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(501, 404)
        Me.Controls.Add(Me.TextBoxLineID)
        Me.Controls.Add(Me.LabelLineId)
        Me.Controls.Add(Me.CheckBoxIsTest)
        Me.Controls.Add(Me.LabelStatus)
        Me.Controls.Add(Me.ComboBoxStatus)
        Me.Controls.Add(Me.ButtonResend)
        Me.Controls.Add(Me.LabelDocNum)
        Me.Controls.Add(Me.TextBoxDocNum)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents TextBoxDocNum As TextBox
    Friend WithEvents LabelDocNum As Label
    Friend WithEvents ButtonResend As Button
    Friend WithEvents ComboBoxStatus As ComboBox
    Friend WithEvents LabelStatus As Label
    Friend WithEvents CheckBoxIsTest As CheckBox
    Friend WithEvents LabelLineId As Label
    Friend WithEvents TextBoxLineID As TextBox
End Class
