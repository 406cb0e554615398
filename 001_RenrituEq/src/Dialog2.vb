' Lets the user build a request sentence about numbered equations, then hands that sentence back
' through the shared WindowCommand when the dialog closes. The inputs are two equation-number
' combo boxes, a free-text expression box and a request-phrase combo box. Each text change calls
' IraiBunHyoji, which rebuilds IraiBunLabel from the current inputs and hides any input the chosen
' phrase cannot use. Load and ClearButton_Click reset the same fields. DB2Left and DB2Top keep the
' dialog's position, so the next opening appears where the last one closed.
Option Explicit On
Public Class Dialog2

    ''' <summary>
    ''' Read by Dialog2_Closing to choose the returned command. It is reset to "kakusan" on every
    ''' load, so a close that does not come through OK returns the hide command.
    ''' </summary>
    Dim ResultJudge As String
    ''' <summary>
    ''' These particles are fields, not locals. A phrase that matches no case in IraiBunHyoji reuses
    ''' the values left by the previous call.
    ''' </summary>
    Dim ShikiJyoshi1 As String
    Dim ShikiJyoshi2 As String

    Private Sub Dialog2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Restores the position saved by the Closed handler or the OK button.
        Me.Left = DB2Left
        Me.Top = DB2Top

        ResultJudge = "kakusan"
        ' クリア and Esc only clear the fields. Without a DialogResult the button starts no close
        ' (Mono's CancelButton setter gives it Cancel, and Mono closes the dialog at once on that).
        ClearButton.DialogResult = DialogResult.None

        ' Any TextChanged handler raised here runs IraiBunHyoji before the label and visibility
        ' are reset below, so the lines after these settle the final state.
        ShikiBanComboBox.Text = ""
        ShikiBanComboBox2.Text = ""
        IraiShikiTextBox.Text = ""
        IraiNaiyoComboBox.Text = ""

        IraiBunLabel.Text = "[]式"
        ShikiBanComboBox2.Visible = True
        IraiShikiTextBox.Visible = True
        IraiNaiyoComboBox.Visible = True


        ShikiBanComboBox.Items.Clear()
        ShikiBanComboBox2.Items.Clear()

        Dim I As Integer
        ' Adds the numbers 1 to MaxShikiNo-1, then one blank entry so that picking it clears the
        ' number. For example, MaxShikiNo = 4 gives the items 1, 2, 3 and blank.
        For I = 1 To MaxShikiNo - 1
            ShikiBanComboBox.Items.Add(I.ToString)
            ShikiBanComboBox2.Items.Add(I.ToString)
        Next

        ShikiBanComboBox.Items.Add("".ToString)
        ShikiBanComboBox2.Items.Add("".ToString)

        ShikiBanComboBox.Select()

    End Sub

    Private Sub Dialog2_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Saving here also covers the title-bar close, which the OK handler alone would not see.
        DB2Left = Me.Left
        DB2Top = Me.Top
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DB2Left = Me.Left
        DB2Top = Me.Top

        ' Must be set before DialogResult, because assigning DialogResult closes the modal dialog
        ' and Dialog2_Closing then reads ResultJudge.
        ResultJudge = "OK"

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        ShikiBanComboBox.Text = ""
        ShikiBanComboBox2.Text = ""
        IraiShikiTextBox.Text = ""
        IraiNaiyoComboBox.Text = ""

        ' With every input empty, IraiBunHyoji leaves the label as it was, so the label is reset
        ' explicitly here.
        IraiBunLabel.Text = "[]式"
        ShikiBanComboBox2.Visible = True
        IraiShikiTextBox.Visible = True
        IraiNaiyoComboBox.Visible = True

        ShikiBanComboBox.Select()
    End Sub

    Private Sub Dialog2_Helpbutton_Click(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Asks for confirmation and turns off the title-bar help button if the answer is No.
        If MessageBox.Show("終了しますか？", "終了確認ダイアログ", MessageBoxButtons.YesNo) = DialogResult.No Then
            Me.HelpButton = False
        End If
    End Sub

    ''' <summary>
    ''' Runs for OK and the title-bar close alike, so ResultJudge records which one started the
    ''' close. Only "OK" returns the composed sentence; "X" and "kakusan" return the hide command
    ''' "隠さん". クリア and Esc start no close, and leave ResultJudge at "kakusan".
    ''' </summary>
    Private Sub Dialog2_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Select Case ResultJudge
            Case "OK"

                WindowCommand = IraiBunLabel.Text

            Case "X", "kakusan"

                WindowCommand = ("隠さん")

        End Select
    End Sub

    Private Sub IraiBunLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IraiBunLabel.Click

    End Sub

    '↓式番号プルダウン指定変更時
    Private Sub ShikibanComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShikiBanComboBox.SelectedIndexChanged

    End Sub

    '↓式番号テキスト入力時
    Private Sub ShikibanComboBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShikiBanComboBox.TextChanged

        IraiBunHyoji()

    End Sub

    '↓式番号２テキスト入力時
    Private Sub ShikiBanComboBox2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShikiBanComboBox2.TextChanged

        ' A second equation number and a typed expression exclude each other. Filling one hides
        ' and empties the other, and emptying it shows the other again.
        If ShikiBanComboBox2.Text <> "" Then

            IraiShikiTextBox.Visible = False
            IraiShikiTextBox.Text = ""

        Else

            IraiShikiTextBox.Visible = True

        End If

        IraiBunHyoji()

    End Sub

    '↓依頼する式テキスト入力時
    Private Sub IraiShikiTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IraiShikiTextBox.TextChanged

        ' Mirror of ShikiBanComboBox2_TextChanged for the typed expression.
        If IraiShikiTextBox.Text <> "" Then

            ShikiBanComboBox2.Visible = False
            ShikiBanComboBox2.Text = ""

        Else

            ShikiBanComboBox2.Visible = True

        End If

        IraiBunHyoji()

    End Sub

    '↓依頼内容プルダウン指定変更時
    Private Sub IraiNaiyoComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IraiNaiyoComboBox.SelectedIndexChanged, IraiNaiyoComboBox.TextChanged
        ' Handles both selection and typing, so a phrase typed by hand also rebuilds the label.
        IraiBunHyoji()
    End Sub

    Private Sub SetTitle(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A second Load handler that only sets the window title.
        Me.Text = "助さん"
    End Sub

    '↓依頼文表示
    Private Sub IraiBunHyoji()
        ' Shows all three inputs first and then hides them case by case, so visibility is
        ' recomputed from the current values on each call.
        ShikiBanComboBox.Visible = True
        ShikiBanComboBox2.Visible = True
        IraiShikiTextBox.Visible = True

        ' Basic form. Later blocks overwrite the label, so the last matching block wins. For
        ' example, 2, x and を足す。 give [2]式xを足す。 here, then [2]式にxを足す。 in the expression block.
        If ShikiBanComboBox.Text <> "" Then

            IraiBunLabel.Text = "[" & ShikiBanComboBox.Text & "]式" & IraiShikiTextBox.Text & IraiNaiyoComboBox.Text

        End If

        ' With a second number the label joins both numbers. For example, 1, 3 and を引く。 give
        ' [1]式から[3]式を引く。.
        If ShikiBanComboBox2.Text <> "" Then

            IraiShikiTextBox.Visible = False

            Select Case IraiNaiyoComboBox.Text
                Case "を足す。"
                    ShikiJyoshi1 = "式に"
                    ShikiJyoshi2 = "式"
                Case "を引く。"
                    ShikiJyoshi1 = "式から"
                    ShikiJyoshi2 = "式"
                Case "を代入する。"
                    ShikiJyoshi1 = "式に"
                    ShikiJyoshi2 = "式"
                Case "が解です。"
                    ShikiJyoshi1 = "式と"
                    ShikiJyoshi2 = "式"
            End Select

            IraiBunLabel.Text = "[" & ShikiBanComboBox.Text & "]" & ShikiJyoshi1 & "[" & ShikiBanComboBox2.Text & "]" & ShikiJyoshi2 & IraiNaiyoComboBox.Text

        End If

        ' Only ShikiJyoshi1 enters the label built in this block. The typed expression takes the
        ' place of a second number.
        If IraiShikiTextBox.Text <> "" Then

            ShikiBanComboBox2.Visible = False

            Select Case IraiNaiyoComboBox.Text
                Case "を足す。"
                    ShikiJyoshi1 = "式に"
                    ShikiJyoshi2 = "を"
                Case "を引く。"
                    ShikiJyoshi1 = "式から"
                    ShikiJyoshi2 = "を"
                Case "を掛ける。"
                    ShikiJyoshi1 = "式に"
                    ShikiJyoshi2 = "を"
                    ShikiBanComboBox2.Visible = False
                    ShikiBanComboBox2.Text = ""
                Case "で割る。"
                    ShikiJyoshi1 = "式を"
                    ShikiJyoshi2 = "を"
                    ShikiBanComboBox2.Visible = False
                    ShikiBanComboBox2.Text = ""
                Case "を代入する。"
                    ShikiJyoshi1 = "式に"
                    ShikiJyoshi2 = "式を"
                Case "を移項する。"
                    ShikiJyoshi1 = "式の"
                    ShikiJyoshi2 = "を"
                Case "が解です。"
                    ShikiJyoshi1 = "式と"
                    ShikiJyoshi2 = "式"
            End Select

            IraiBunLabel.Text = "[" & ShikiBanComboBox.Text & "]" & ShikiJyoshi1 & IraiShikiTextBox.Text & IraiNaiyoComboBox.Text

        End If

        ' Phrases that need no second equation number empty that box, and が解です。 empties the
        ' expression box. Emptying a box that held text raises its TextChanged handler, which
        ' calls this method again.
        If IraiNaiyoComboBox.Text <> "" Then

            Select Case IraiNaiyoComboBox.Text
                Case "を掛ける。"
                    ShikiBanComboBox2.Visible = False
                    ShikiBanComboBox2.Text = ""
                Case "で割る。"
                    ShikiBanComboBox2.Visible = False
                    ShikiBanComboBox2.Text = ""
                Case "を移項する。"
                    ShikiBanComboBox2.Visible = False
                    ShikiBanComboBox2.Text = ""
                Case "が解です。"
                    IraiShikiTextBox.Visible = False
                    IraiShikiTextBox.Text = ""
                Case Else
            End Select

        End If

        ' Handled last, so these phrases override every label and visibility set above. を計算する。
        ' keeps only the first number, for example [4]式を計算する。.
        Select Case IraiNaiyoComboBox.Text
            Case "を計算する。"
                ShikiJyoshi1 = "式を"
                IraiBunLabel.Text = "[" & ShikiBanComboBox.Text & "]" & ShikiJyoshi1 & IraiNaiyoComboBox.Text
                ShikiBanComboBox2.Visible = False
                ShikiBanComboBox2.Text = ""
                IraiShikiTextBox.Visible = False
                IraiShikiTextBox.Text = ""
            Case "不定です。"
                ' These phrases and the commands list, help, exit and 隠さん jump to the shared
                ' branch. There the label becomes the phrase alone, and every number and
                ' expression input is hidden and emptied.
                GoTo BunKyou1
            Case "不能です。"
                GoTo BunKyou1
            Case "list"
                GoTo BunKyou1
            Case "help"
                GoTo BunKyou1
            Case "exit"
                GoTo BunKyou1
            Case "隠さん"
BunKyou1:

                IraiBunLabel.Text = IraiNaiyoComboBox.Text
                ShikiBanComboBox.Visible = False
                ShikiBanComboBox.Text = ""
                ShikiBanComboBox2.Visible = False
                ShikiBanComboBox2.Text = ""
                IraiShikiTextBox.Visible = False
                IraiShikiTextBox.Text = ""
                Exit Sub
        End Select

    End Sub

End Class
