''' <summary>001_RenrituEq: the tutor's session, and the rules and refusals it rests on.</summary>
Public Class TutorTests

    ''' <summary>Reads the problem file and runs MainCalk on typed instructions, as after 隠さん.</summary>
    Private Shared Function Session(input As String(), problems As String()) As String
        ' With SukeShiyoSW at 0, MainCalk takes each instruction from the input lines.
        Return Ui.Run(Sub()
                          Tutor.ReadProblem(problems(0))
                          Tutor.SukeShiyoSW = 0
                          Tutor.MainCalk()
                      End Sub, input, problems)
    End Function

    <Fact>
    Sub SolvingSessionFromPickerAndHelperToTheClosingMessage()
        ' Starting at 1 brings up the helper. The queued answers choose the file, then list, then
        ' 隠さん, after which the typed lines are used.
        Tutor.SukeShiyoSW = 1
        Dim out = Ui.Run(Sub()
                             Ui.Answer(Ui.Pick("R-p.txt"), Ui.Choose("list"), Ui.Choose("隠さん"))
                             Tutor.Main()
                         End Sub,
                         {"[1]に[2]をたす", "[4]を2でわる", "[1]に[6]を代入する", "[8]の2を移項する", "[6]と[10]が解です", "", ""},
                         {"R-p.txt", "1,x+y=3,x-y=1,(x,y)=(2,1)"})
        ' Each instruction adds one or two equations. [1]+[2] gives the layout [3] and 2x=4 as
        ' [4], and [4]÷2 gives [5], calculated as [6] x=2. Substituting into [1] gives [7] and
        ' [8], and moving the 2 gives [9] and y=1 as [10].
        Assert.Contains("[ 1 ]  x+y = 3: " & vbLf & "[ 2 ]  x-y = 1: ", out)
        Assert.Contains("＋）χ－ｙ = １", out)
        Assert.Contains("――――   ・・・ [3]", out)
        Assert.Contains("　２χ = ４   ・・・ [4]", out)
        Assert.Contains("　( ２χ )÷２ = ( ４ )÷２   ・・・ [5]", out)
        Assert.Contains("[ 5 ]式を計算します。", out)
        Assert.Contains("　χ = ２   ・・・ [6]", out)
        Assert.Contains("　( ２ )＋ｙ = ３   ・・・ [7]", out)
        Assert.Contains("　＋ｙ = ３－２   ・・・ [9]", out)
        Assert.Contains("　ｙ = １   ・・・ [10]", out)
        Assert.Contains("（ｘ，ｙ）＝（　２　，１　）", out)
        Assert.Contains("Good !!  正解が導かれました。", out)
        Assert.Contains("最終問題までお付き合いいただき", out)
    End Sub

    <Fact>
    Sub MultiplyingAFractionEquationThenCalculating()
        ' Multiplying by 6 gives 6(x/2+y/3)=3x+2y and 2×6=12, so [4] and the recalculated [5] both
        ' read 3x+2y=12. That is the second equation itself, which is why 不定 is accepted.
        Dim out = Session({"[1]に6をかける", "[3]を計算する", "不定", "", "不能", ""},
                          {"R-f.txt", "1,x/2+y/3=2,3x+2y=12,(x,y)=T", "2,x+y=1,x+y=2,(x,y)=n"})
        Assert.Contains("　( ―＋― )×６ = ( ２ )×６   ・・・ [3]", out)
        Assert.Contains("[ 3 ]式を計算します。", out)
        Assert.Contains("　３χ＋２ｙ = １２   ・・・ [4]", out)
        Assert.Contains("　３χ＋２ｙ = １２   ・・・ [5]", out)
        Assert.Contains("そうです。不定です。", out)
        ' A lowercase n in the problem file marks 不能 as well.
        Assert.Contains("その通り。不能です。", out)
    End Sub

    <Fact>
    Sub RefusalsLeaveTheProblemOpen()
        ' The first five instructions are refused and add no equation, so the later [1]+[2] still
        ' produces [3] and [4]. 不能 is refused for a T problem before 不定 is accepted.
        Dim out = Session({"[1]に[3]をたす", "[1]から[3]をひく", "[7]をたす", "[1]と[2]が解です", "[1]を0でわる",
                           "[1]に[2]をたす", "不能", "不定", ""},
                          {"R-t.txt", "1,x+y=1,2x+2y=2,(x,y)=T"})
        ' Splitting on the message and subtracting one counts it: once for the addition and once
        ' for the subtraction.
        Assert.Equal(2, out.Split({" [ 3 ]式はありません。"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("――――   ・・・ [3]", out)
        Assert.Contains("　３χ＋３ｙ = ３   ・・・ [4]", out)
        Assert.Contains(" [ 7 ]式は、ありません。", out)
        Assert.Contains(" [1]式と[2]式では、解になりません。", out)
        Assert.Contains(" 分母が 0 は計算できません。", out)
        Assert.Contains("この方程式は、< 不能 > ではありません。", out)
        Assert.Contains("そうです。不定です。", out)
    End Sub

    <Fact>
    Sub ProblemsWithABracketLeftOpenAreReportedAndTheSessionGoesOn()
        ' The first is skipped after its check; the second is shown with a note, and can be answered.
        Dim out = Session({"", "不定", ""},
                          {"R-o.txt", "1,2(x+1=5,x-y=0,(x,y)=(3,3)", "2,[2x+1/3=5,x+y=1,(x,y)=T"})
        ' An open round bracket and an unclosed square bracket get different notes, the second
        ' with a full-width colon.
        Assert.Contains("2(x+1 : 式の丸括弧 ( ) をチェックしてください。", out)
        Assert.Contains("[2x+1/3 ：　式の設定をチェックしてください。", out)
        Assert.Contains("そうです。不定です。", out)
    End Sub

    <Fact>
    Sub HelpHandsThePageToTheDesktopOpenerAndTheSessionGoesOn()
        ' xdg-open gives the page to the viewer named in BROWSER when the desktop names none.
        Environment.SetEnvironmentVariable("BROWSER", "sh viewer.sh")
        ' Finally clears BROWSER so that later tests do not inherit the viewer script.
        Try
            Dim out = Ui.Run(Sub()
                                 Tutor.ReadProblem("R-t.txt")
                                 Tutor.SukeShiyoSW = 0
                                 Tutor.MainCalk()
                                 ' The viewer runs as a separate process, so the test waits up to
                                 ' 20 seconds. The script writes to o and then renames it, so
                                 ' opened appears only when complete.
                                 Threading.SpinWait.SpinUntil(Function() File.Exists("opened"), 20000)
                             End Sub, {"help", "list", "不定", ""},
                             {"R-t.txt", "1,x+y=1,2x+2y=2,(x,y)=T"}, {"連立二元一次方程式 Help.mht", "page"},
                             {"viewer.sh", "printf %s ""$1"" > o; mv o opened"})
            ' The script records its first argument, so this checks that the page's name was
            ' handed over.
            Assert.Equal({"連立二元一次方程式 Help.mht"}, Ui.Written("opened"))
            Assert.Contains("[ 1 ]  x+y = 1: ", out)
        Finally
            Environment.SetEnvironmentVariable("BROWSER", Nothing)
        End Try
    End Sub

    <Fact>
    Sub PastThirtyStepsRetryShowsTheProblemAgainAndNextMovesOn()
        Dim steps = Enumerable.Repeat("[1]に1をたす", 14)
        ' R restarts problem 1 from its heading, the same fourteen additions bring the prompt
        ' back, and N moves on to problem 2.
        Dim input = steps.Concat({"R"}).Concat(steps).Concat({"N", "不定", ""}).ToArray()
        Dim out = Session(input, {"R-p.txt", "1,x+y=3,x-y=1,(x,y)=(2,1)", "2,x+y=1,2x+2y=2,(x,y)=T"})
        Assert.Equal(2, out.Split({"もう一度挑戦しましょうか(R)"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(2, out.Split({"〈 第 1 問 〉"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("〈 第 2 問 〉", out)
    End Sub

    <Fact>
    Sub ReadProblemTakesTheAnswerFilesThat003Writes()
        ' Blank lines between problems are not counted, so ProblemMaxNum is 2.
        Ui.Run(Sub() Tutor.ReadProblem("R-Treat R-q.txt"), {},
               {"R-Treat R-q.txt", "1,x+y=3,x-y=1,(x,y)=(2,1)", "", "2,x+y=1,2x+2y=2,(x,y)=T", ""})
        Assert.Equal({"x+y", "3", "x-y", "1"}, {Tutor.ProblemExp(1, 1, 1), Tutor.ProblemExp(1, 1, 2),
                                             Tutor.ProblemExp(1, 2, 1), Tutor.ProblemExp(1, 2, 2)})
        Assert.Equal("(x,y)=(2,1)", Tutor.Answer(1))
        Assert.Equal("T", Tutor.Answer(2))
        Assert.Equal(2, Tutor.ProblemMaxNum)
    End Sub

    <Fact>
    Sub SpecialOrderRewritesTAndSwitchesTheHelper()
        ' SpecialOrder returns False for a command it only rewrites, as t becoming [1]T, and True
        ' for one it handles itself. After exit, the input no keeps the session going.
        Dim command = "t", handled As Boolean
        Assert.False(Tutor.SpecialOrder(command, 3))
        Assert.Equal("[1]T", command)
        command = "隠さん"
        Assert.True(Tutor.SpecialOrder(command, 3))
        Assert.Equal(0, CInt(Tutor.SukeShiyoSW))
        command = "助さん"
        Assert.True(Tutor.SpecialOrder(command, 3))
        Assert.Equal(1, CInt(Tutor.SukeShiyoSW))
        command = "exit"
        Dim out = Ui.Run(Sub() handled = Tutor.SpecialOrder(command, 3), {"no"})
        Assert.True(handled)
        Assert.Contains("続けます！", out)
    End Sub

    <Fact>
    Sub HelperDialogClearsWithoutClosingAndComposesASentenceThatBecomesAnInstruction()
        Tutor.MaxShikiNo = 3
        Dim dialog As New RenrituEq.Dialog2()
        Dim cleared As String() = Nothing
        Ui.Run(Sub()
                   ' One queued action drives the dialog. クリア empties the equation box and resets
                   ' the label while the dialog stays open, and then the new choices and OK
                   ' compose WindowCommand.
                   Ui.Answer(Sub(f)
                                 dialog.ShikiBanComboBox.Text = "2"
                                 dialog.ClearButton.PerformClick()
                                 cleared = {dialog.ShikiBanComboBox.Text, dialog.IraiBunLabel.Text}
                                 dialog.ShikiBanComboBox.Text = "1"
                                 dialog.ShikiBanComboBox2.Text = "2"
                                 dialog.IraiNaiyoComboBox.SelectedItem = "を足す。"
                                 dialog.OK_Button.PerformClick()
                             End Sub)
                   dialog.ShowDialog()
               End Sub, {})
        Assert.Equal({"", "[]式"}, cleared)
        Assert.Equal("[1]式に[2]式を足す。", Tutor.WindowCommand)
        Dim command = StrConv(Tutor.WindowCommand, VbStrConv.Lowercase + VbStrConv.Narrow)
        Assert.Equal("[1]+[2]", Tutor.MakeInnerOrder2(Tutor.MakeInnerOrder1(command)))
        ' A close right after クリア closes at once and hides the helper.
        dialog = New RenrituEq.Dialog2()
        Ui.Run(Sub()
                   Ui.Answer(Sub(f)
                                 dialog.ClearButton.PerformClick()
                                 dialog.Close()
                                 dialog.Hide() ' ends the dialog where the close was refused
                             End Sub)
                   dialog.ShowDialog()
               End Sub, {})
        ' The dialog leaves 隠さん in WindowCommand, the same word SpecialOrder takes to set
        ' SukeShiyoSW to 0.
        Assert.Equal("隠さん", Tutor.WindowCommand)
    End Sub

    <Fact>
    Sub HelpPageBesideTheProgramListsInstructionsTheTutorAccepts()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim page = File.ReadAllText(Path.Combine(folder, "連立二元一次方程式 Help.mht"))
        Dim examples = Text.RegularExpressions.Regex.Matches(page, "<kbd>(\[[^<]+)</kbd>")
        Assert.NotEmpty(examples)
        Tutor.MaxShikiNo = 20
        For Each example As Text.RegularExpressions.Match In examples
            ' Each example goes through MakeInnerOrder1, MakeInnerOrder2, BunriCommand's split
            ' into front and comm, and then InnerCommandTest. A failure reports the example and
            ' what was printed.
            Dim command = Tutor.MakeInnerOrder2(Tutor.MakeInnerOrder1(example.Groups(1).Value))
            Dim front As Integer, comm As String = Nothing, accepted As Boolean
            Tutor.BunriCommand(command, front, comm)
            Dim out = Ui.Run(Sub() accepted = Tutor.InnerCommandTest(command, front, comm, 20), {})
            Assert.True(accepted, example.Value & " " & out)
        Next
    End Sub
End Class
