<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dialog2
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.ClearButton = New System.Windows.Forms.Button()
        Me.IraiNaiyoComboBox = New System.Windows.Forms.ComboBox()
        Me.IraiNaiyoLabel = New System.Windows.Forms.Label()
        Me.IraiShikiTextBox = New System.Windows.Forms.TextBox()
        Me.IraiShikiLabel = New System.Windows.Forms.Label()
        Me.ShikiHyojiLabel = New System.Windows.Forms.Label()
        Me.ShikiBanComboBox = New System.Windows.Forms.ComboBox()
        Me.KakkoMaeLabel = New System.Windows.Forms.Label()
        Me.ShikiBanLabel = New System.Windows.Forms.Label()
        Me.IraiBunLabel = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ShikiBanComboBox2 = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.KakkoUshiroLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ClearButton, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(140, 229)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 27)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 21)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'ClearButton
        '
        Me.ClearButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ClearButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ClearButton.Location = New System.Drawing.Point(76, 3)
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(67, 21)
        Me.ClearButton.TabIndex = 1
        Me.ClearButton.Text = "クリア"
        '
        'IraiNaiyoComboBox
        '
        Me.IraiNaiyoComboBox.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.IraiNaiyoComboBox.FormattingEnabled = True
        Me.IraiNaiyoComboBox.Items.AddRange(New Object() {"を足す。", "を引く。", "を掛ける。", "で割る。", "を移項する。", "を代入する。", "を計算する。", "が解です。", "不定です。", "不能です。", "", "list", "help", "exit", "隠さん"})
        Me.IraiNaiyoComboBox.Location = New System.Drawing.Point(100, 187)
        Me.IraiNaiyoComboBox.Name = "IraiNaiyoComboBox"
        Me.IraiNaiyoComboBox.Size = New System.Drawing.Size(147, 24)
        Me.IraiNaiyoComboBox.TabIndex = 20
        '
        'IraiNaiyoLabel
        '
        Me.IraiNaiyoLabel.AutoSize = True
        Me.IraiNaiyoLabel.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.IraiNaiyoLabel.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.IraiNaiyoLabel.Location = New System.Drawing.Point(23, 187)
        Me.IraiNaiyoLabel.Name = "IraiNaiyoLabel"
        Me.IraiNaiyoLabel.Size = New System.Drawing.Size(57, 12)
        Me.IraiNaiyoLabel.TabIndex = 19
        Me.IraiNaiyoLabel.Text = "依頼内容"
        '
        'IraiShikiTextBox
        '
        Me.IraiShikiTextBox.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.IraiShikiTextBox.Location = New System.Drawing.Point(100, 145)
        Me.IraiShikiTextBox.Name = "IraiShikiTextBox"
        Me.IraiShikiTextBox.Size = New System.Drawing.Size(147, 23)
        Me.IraiShikiTextBox.TabIndex = 18
        Me.IraiShikiTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'IraiShikiLabel
        '
        Me.IraiShikiLabel.AutoSize = True
        Me.IraiShikiLabel.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.IraiShikiLabel.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.IraiShikiLabel.Location = New System.Drawing.Point(23, 145)
        Me.IraiShikiLabel.Name = "IraiShikiLabel"
        Me.IraiShikiLabel.Size = New System.Drawing.Size(65, 12)
        Me.IraiShikiLabel.TabIndex = 17
        Me.IraiShikiLabel.Text = "依頼する式"
        '
        'ShikiHyojiLabel
        '
        Me.ShikiHyojiLabel.AutoSize = True
        Me.ShikiHyojiLabel.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ShikiHyojiLabel.Location = New System.Drawing.Point(186, 63)
        Me.ShikiHyojiLabel.Name = "ShikiHyojiLabel"
        Me.ShikiHyojiLabel.Size = New System.Drawing.Size(0, 19)
        Me.ShikiHyojiLabel.TabIndex = 16
        '
        'ShikiBanComboBox
        '
        Me.ShikiBanComboBox.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ShikiBanComboBox.FormattingEnabled = True
        Me.ShikiBanComboBox.Location = New System.Drawing.Point(133, 58)
        Me.ShikiBanComboBox.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
        Me.ShikiBanComboBox.Name = "ShikiBanComboBox"
        Me.ShikiBanComboBox.Size = New System.Drawing.Size(61, 24)
        Me.ShikiBanComboBox.TabIndex = 14
        '
        'KakkoMaeLabel
        '
        Me.KakkoMaeLabel.AutoSize = True
        Me.KakkoMaeLabel.Font = New System.Drawing.Font("MS UI Gothic", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.KakkoMaeLabel.Location = New System.Drawing.Point(120, 58)
        Me.KakkoMaeLabel.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.KakkoMaeLabel.Name = "KakkoMaeLabel"
        Me.KakkoMaeLabel.Size = New System.Drawing.Size(18, 24)
        Me.KakkoMaeLabel.TabIndex = 13
        Me.KakkoMaeLabel.Text = "["
        '
        'ShikiBanLabel
        '
        Me.ShikiBanLabel.AutoSize = True
        Me.ShikiBanLabel.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ShikiBanLabel.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.ShikiBanLabel.Location = New System.Drawing.Point(23, 69)
        Me.ShikiBanLabel.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.ShikiBanLabel.Name = "ShikiBanLabel"
        Me.ShikiBanLabel.Size = New System.Drawing.Size(51, 12)
        Me.ShikiBanLabel.TabIndex = 12
        Me.ShikiBanLabel.Text = "式番号1"
        '
        'IraiBunLabel
        '
        Me.IraiBunLabel.AutoSize = True
        Me.IraiBunLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.IraiBunLabel.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.IraiBunLabel.ForeColor = System.Drawing.SystemColors.Desktop
        Me.IraiBunLabel.Location = New System.Drawing.Point(25, 19)
        Me.IraiBunLabel.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.IraiBunLabel.Name = "IraiBunLabel"
        Me.IraiBunLabel.Size = New System.Drawing.Size(140, 23)
        Me.IraiBunLabel.TabIndex = 11
        Me.IraiBunLabel.Text = "依頼文の表示"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(192, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(18, 24)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "]"
        '
        'ShikiBanComboBox2
        '
        Me.ShikiBanComboBox2.DropDownWidth = 45
        Me.ShikiBanComboBox2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ShikiBanComboBox2.FormattingEnabled = True
        Me.ShikiBanComboBox2.Location = New System.Drawing.Point(134, 100)
        Me.ShikiBanComboBox2.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
        Me.ShikiBanComboBox2.Name = "ShikiBanComboBox2"
        Me.ShikiBanComboBox2.Size = New System.Drawing.Size(60, 24)
        Me.ShikiBanComboBox2.TabIndex = 22
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("MS UI Gothic", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.Location = New System.Drawing.Point(120, 99)
        Me.Label3.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(18, 24)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "["
        '
        'KakkoUshiroLabel
        '
        Me.KakkoUshiroLabel.AutoSize = True
        Me.KakkoUshiroLabel.Font = New System.Drawing.Font("MS UI Gothic", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.KakkoUshiroLabel.Location = New System.Drawing.Point(192, 58)
        Me.KakkoUshiroLabel.Name = "KakkoUshiroLabel"
        Me.KakkoUshiroLabel.Size = New System.Drawing.Size(18, 24)
        Me.KakkoUshiroLabel.TabIndex = 15
        Me.KakkoUshiroLabel.Text = "]"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label1.Location = New System.Drawing.Point(23, 111)
        Me.Label1.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 12)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "式番号2"
        '
        'Dialog2
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ClearButton
        Me.ClientSize = New System.Drawing.Size(298, 268)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ShikiBanComboBox2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.IraiNaiyoComboBox)
        Me.Controls.Add(Me.IraiNaiyoLabel)
        Me.Controls.Add(Me.IraiShikiTextBox)
        Me.Controls.Add(Me.IraiShikiLabel)
        Me.Controls.Add(Me.ShikiHyojiLabel)
        Me.Controls.Add(Me.KakkoUshiroLabel)
        Me.Controls.Add(Me.ShikiBanComboBox)
        Me.Controls.Add(Me.KakkoMaeLabel)
        Me.Controls.Add(Me.ShikiBanLabel)
        Me.Controls.Add(Me.IraiBunLabel)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dialog2"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Dialog2"
        Me.TopMost = True
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents IraiNaiyoComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents IraiNaiyoLabel As System.Windows.Forms.Label
    Friend WithEvents IraiShikiTextBox As System.Windows.Forms.TextBox
    Friend WithEvents IraiShikiLabel As System.Windows.Forms.Label
    Friend WithEvents ShikiHyojiLabel As System.Windows.Forms.Label
    Friend WithEvents ShikiBanComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents KakkoMaeLabel As System.Windows.Forms.Label
    Friend WithEvents ShikiBanLabel As System.Windows.Forms.Label
    Friend WithEvents IraiBunLabel As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ShikiBanComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents KakkoUshiroLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
