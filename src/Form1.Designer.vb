<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Combo_ModeSelect = New System.Windows.Forms.ComboBox()
        Me.Output_Text = New System.Windows.Forms.TextBox()
        Me.Button_Read = New System.Windows.Forms.Button()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.SuspendLayout()
        '
        'Combo_ModeSelect
        '
        Me.Combo_ModeSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Combo_ModeSelect.FormattingEnabled = True
        Me.Combo_ModeSelect.Location = New System.Drawing.Point(80, 220)
        Me.Combo_ModeSelect.Name = "Combo_ModeSelect"
        Me.Combo_ModeSelect.Size = New System.Drawing.Size(380, 20)
        Me.Combo_ModeSelect.TabIndex = 0
        '
        'Output_Text
        '
        Me.Output_Text.Location = New System.Drawing.Point(80, 45)
        Me.Output_Text.Multiline = True
        Me.Output_Text.Name = "Output_Text"
        Me.Output_Text.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.Output_Text.Size = New System.Drawing.Size(380, 135)
        Me.Output_Text.TabIndex = 1
        '
        'Button_Read
        '
        Me.Button_Read.Location = New System.Drawing.Point(175, 270)
        Me.Button_Read.Name = "Button_Read"
        Me.Button_Read.Size = New System.Drawing.Size(190, 25)
        Me.Button_Read.TabIndex = 0
        Me.Button_Read.Text = "OMR読み取り"
        Me.Button_Read.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(524, 313)
        Me.Controls.Add(Me.Button_Read)
        Me.Controls.Add(Me.Output_Text)
        Me.Controls.Add(Me.Combo_ModeSelect)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "Form1"
        Me.Text = "SR-450 ｻﾝﾌﾟﾙﾌﾟﾛｸﾞﾗﾑ-1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Combo_ModeSelect As System.Windows.Forms.ComboBox
    Friend WithEvents Output_Text As System.Windows.Forms.TextBox
    Friend WithEvents Button_Read As System.Windows.Forms.Button
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort

End Class
