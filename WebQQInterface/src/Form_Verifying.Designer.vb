<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Verifying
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
        Me.PictureBox_Valid = New System.Windows.Forms.PictureBox()
        Me.TextBox_Code = New System.Windows.Forms.TextBox()
        Me.Button_OK = New System.Windows.Forms.Button()
        CType(Me.PictureBox_Valid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox_Valid
        '
        Me.PictureBox_Valid.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox_Valid.Name = "PictureBox_Valid"
        Me.PictureBox_Valid.Size = New System.Drawing.Size(144, 81)
        Me.PictureBox_Valid.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox_Valid.TabIndex = 0
        Me.PictureBox_Valid.TabStop = False
        '
        'TextBox_Code
        '
        Me.TextBox_Code.Location = New System.Drawing.Point(12, 102)
        Me.TextBox_Code.Name = "TextBox_Code"
        Me.TextBox_Code.Size = New System.Drawing.Size(58, 20)
        Me.TextBox_Code.TabIndex = 1
        '
        'Button_OK
        '
        Me.Button_OK.Location = New System.Drawing.Point(81, 99)
        Me.Button_OK.Name = "Button_OK"
        Me.Button_OK.Size = New System.Drawing.Size(75, 23)
        Me.Button_OK.TabIndex = 2
        Me.Button_OK.Text = "确定"
        Me.Button_OK.UseVisualStyleBackColor = True
        '
        'Form_Validating
        '
        Me.AcceptButton = Me.Button_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(166, 131)
        Me.Controls.Add(Me.Button_OK)
        Me.Controls.Add(Me.TextBox_Code)
        Me.Controls.Add(Me.PictureBox_Valid)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form_Validating"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "请输入验证码"
        CType(Me.PictureBox_Valid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox_Valid As System.Windows.Forms.PictureBox
    Friend WithEvents TextBox_Code As System.Windows.Forms.TextBox
    Friend WithEvents Button_OK As System.Windows.Forms.Button
End Class
