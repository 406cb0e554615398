''' <summary>
''' Runs a console tutor in which the learner solves a system of two linear equations step by step,
''' by naming operations on numbered equations. Main calls Openning, ReadProblem, WindowTitle,
''' MainCalk and Ending in that order. ReadProblem fills ProblemExp and Answer from a
''' comma-delimited file, and MainCalk works through the problems. Each command is normalized by
''' MakeInnerOrder1 and MakeInnerOrder2 into a form such as "[1]+3", split by BunriCommand, checked
''' by InnerCommandTest and applied by CommandWork. Every resulting equation is kept in the shared
''' MemLeftExp and MemRightExp slots in a display form and an inner form, and CalkExpression
''' simplifies inner forms by distributing and adding like terms.
''' </summary>
Module Module1
    '  MyFolder_Val ： 実行ファイルと問題ファイルのフォルダー(ディレクトリー)
    '    = "."          同一フォルダー (デフォルト)
    Public MyFolder_Val As String = "."
    ''' <summary>
    ''' Opened by the help command in SpecialOrder. As a bare relative name it is resolved against
    ''' the process's current directory.
    ''' </summary>
    Private HelpHtmlFile As String = "連立二元一次方程式 Help.mht"

    '   DataFileName : 問題ファイル名
    Public DataFileName As String

    '                  以下定数
    '      Tekazu     : 記憶式 数
    '      ProbKazu  ： 連立方程式 問題数
    Private Const Tekazu As Integer = 30
    ''' <summary>
    ''' Upper limit on problems read from the file. ProblemExp and Answer reach ProbKazu + 1 so that
    ''' the debug listing in Main can blank the entry after the last problem. The list command also
    ''' uses this value as the column where the command text starts.
    ''' </summary>
    Private Const ProbKazu As Integer = 50

    '  ProblemMaxNum : 問題数              MainCalk        
    Public ProblemMaxNum As Integer

    '                  以下定数
    '      MojiColor : 文字色
    '      BackChColor : 画面背景色
    '      PromptColor : 表示プロンプト色
    '      AttentColor : 注意色
    '      ResultColor : 解答色
    '      ErrorColor  ： エラー色　
    Private Const MojiColor As ConsoleColor = ConsoleColor.White
    Private Const BackChColor As ConsoleColor = ConsoleColor.DarkBlue
    Private Const PromptColor As ConsoleColor = ConsoleColor.Cyan
    Private Const AttentColor As ConsoleColor = ConsoleColor.Yellow
    Private Const ResultColor As ConsoleColor = ConsoleColor.Yellow
    Private Const ErrorColor As ConsoleColor = ConsoleColor.Magenta

    '   DispCalkRoadHyoji：　デバッグ用   BunsuShikiTukuri()
    '   DispCalkRoadInner：　デバッグ用   ForIn(), BunsuShikiTukuri()
    Public DispCalkRoadHyoji, DispCalkRoadInner As Boolean
    '   DispExpresion : 計算過程を表示  Display()
    '   DispInnerExpresion： 内部式表示 Display()
    Public DispExpresion, DispInnerExpresion As Boolean

    '   MemLeftExp :  左辺式記憶配列     MainCalk
    '   MemRightExp :  右辺式記憶配列
    '   MemCommand: 入力文記憶配列
    Public MemLeftExp(Tekazu + 3, 2) As String
    ''' <summary>
    ''' Column 1 of each slot is the display form and column 2 the inner form (see HozonExp). Slot
    ''' numbers match the [n] labels shown to the learner, and Tekazu + 3 is the highest valid
    ''' index.
    ''' </summary>
    Public MemRightExp(Tekazu + 3, 2) As String
    ''' <summary>
    ''' Holds the normalized command that produced each slot, which list prints beside the equation.
    ''' InnerCommandTest blanks the entry when it rejects a command, and computed follow-up slots
    ''' get the text "[n]c".
    ''' </summary>
    Public MemCommand(Tekazu + 3) As String
    Public DB1Top As Object = 30, DB1Left As Object = 400

    '  SukeShiyoSW : 助さん使用スイッチ 1 = yes,  0 = no
    '              助さん, 隠さん
    '  MaxShikiNo : 式番号                MainCalk
    '  ProblemExp : 連立方程式 問題                         MainCalk
    '  Answer : 解答                                      MainCalk
    '  WindowCommand : ダイアログ・ウィンドウから　　MainCalk
    Public ProblemExp(ProbKazu + 1, 2, 2) As String, Answer(ProbKazu + 1) As String
    ''' <summary>
    ''' SukeShiyoSW selects where MainCalk gets commands: 0 reads a console line, and any other
    ''' value shows Dialog2 and takes WindowCommand. The sukesan and kakusan commands switch it.
    ''' </summary>
    Public SukeShiyoSW As Object = 1, DB2Top As Object = 160, DB2Left As Object = 600
    ''' <summary>
    ''' Number of the next equation slot to fill, so equations 1 to MaxShikiNo - 1 exist; that is
    ''' the range that I, S and list accept. It is passed ByRef into CommandWork, which may advance
    ''' it.
    ''' </summary>
    Public MaxShikiNo As Integer
    ''' <summary>
    ''' MainCalk reads this as the command text right after Dialog2's ShowDialog returns.
    ''' </summary>
    Public WindowCommand As String

    ''' <summary>
    ''' Marks the main thread as a single-threaded apartment, the model that Windows Forms dialogs
    ''' expect.
    ''' </summary>
    <STAThread()>
    Sub Main()
        ' The order matters. The dialog and the console colours come first, the problem file is
        ' read next, and MainCalk runs only once ProblemExp and ProblemMaxNum are filled.
        Openning()
        ReadProblem(DataFileName)
        ' Set to True to list every loaded problem and its answer before the session starts, as a
        ' check of a problem file.
        Dim DevelopSW As Boolean = False    'デバッグ、運用時　変更
        '       DevelopSW : 試運転・運用
        '              問題ファイル 再生

        '   問題ファイルチェックの場合  '
        If DevelopSW Then
            Dim i As Integer = 1
            '       ファイル読込み問題確認
            Do
                ' An empty left side of equation 1 marks the first unfilled problem, and that ends
                ' the listing.
                If ProblemExp(i, 1, 1) = "" Then Exit Do
                Console.WriteLine(" < " & i & " >")
                Console.WriteLine(" " & ProblemExp(i, 1, 1) & " = " & ProblemExp(i, 1, 2))
                Console.WriteLine(" " & ProblemExp(i, 2, 1) & " = " & ProblemExp(i, 2, 2))
                Console.WriteLine("   " & Answer(i) & vbCrLf)
                i = i + 1
            Loop Until i > ProbKazu
            ' After the loop, i is the first unfilled index or ProbKazu + 1, which is why the
            ' problem arrays have that extra entry.
            ProblemExp(i, 1, 1) = ""
            Console.ReadLine()
        End If

        '       問題の計算
        WindowTitle(DataFileName)
        ' WindowTitle needs a directory separator in DataFileName.
        MainCalk()

        '   終了
        Ending()
    End Sub
    Sub Openning()
        Console.WindowHeight = Console.LargestWindowHeight - 20
        Console.SetWindowSize(80, 40)
        ' Declared as Object, so the ShowDialog call below is bound at run time. The dialog is
        ' modal, and the banner stays behind it until it closes.
        Dim DB As Object = New Dialog1
        Console.Title = "連立二元一次方程式 の 依頼 受 くん"
        Console.WriteLine()
        Console.WriteLine("  # ## # # # # # # # # # # # # # # # # # ## #")
        Console.WriteLine("   ##                                     ##")
        Console.WriteLine("  #        連立二元一次方程式を解く         #")
        Console.WriteLine(" #                                           #")
        Console.WriteLine("  #                2018. 4   Ver 1.02       #")
        Console.WriteLine("   ##                                     ##")
        Console.WriteLine("  # ## # # # # # # # # # # # # # # # # # ## #")
        DB.showdialog()

        ' The screen is cleared after the colours are set so that the whole window takes the dark
        ' blue background, not only text written later.
        Console.BackgroundColor = BackChColor
        Console.ForegroundColor = MojiColor
        Console.Clear()

    End Sub
    Sub Ending()
        Console.ForegroundColor = ConsoleColor.White
        Console.WriteLine(vbCrLf & vbCrLf & "　**********************************************************************" & vbCrLf)
        Console.WriteLine("　　　あなたは、私が出題した問題をすべて解かれました。" & vbCrLf)
        Console.WriteLine("　　最終問題までお付き合いいただき、ありがとうございます。" & vbCrLf)
        Console.WriteLine("　　連立方程式の解き方を身近に感じていただけたら、嬉しいかぎりです。" & vbCrLf)
        Console.WriteLine("　　　機会があれば　またお付き合いください。　・・・・・ ")
        Console.Write(vbCrLf & "　**********************************************************************" & vbCrLf & "  ")
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Drives the session. The outer loop picks a problem and resets the slots, and the inner loop
    ''' reads commands until one is accepted as the answer. Each command passes through
    ''' SpecialOrder, BunriCommand, InnerCommandTest and CommandWork in that order, and a later
    ''' stage is skipped when an earlier one handles or rejects the command.
    ''' </summary>
    Sub MainCalk()
        '   問題の掲載と解答
        Dim ProbNo As Integer
        Dim Command As String = ""
        Dim Comment As String = ""
        Dim LeftExp, RightExp As String
        Dim ShikiNoFront As Integer

        Dim DB As Object = New Dialog2
        '              問題の解答 
        ProbNo = 0
        ' Outer loop, one pass per problem. It ends only through the Exit Sub below, once ProbNo
        ' passes ProbKazu or ProblemMaxNum.
        Do
            ProbNo = ProbNo + 1
            ' A problem whose bracket check fails is announced. After Enter, the loop moves one
            ' number further and shows that problem without checking it.
            If Not (SyutudaiTest(ProbNo)) Then
                Console.ForegroundColor = ConsoleColor.Yellow : Console.Write(" 問題番号 [ " & ProbNo & " ]" & "  <Enter>")
                Console.ReadLine()
                ProbNo = ProbNo + 1
            End If
            If ProbNo > ProbKazu Or ProbNo > ProblemMaxNum Then
                Exit Sub
            End If
            ' Each problem starts from empty slots. MondaiHyoji then writes the two given
            ' equations to slots 1 and 2, and MaxShikiNo starts at 3.
            Call InitMemory(Tekazu)
            Console.Clear()
            Call MondaiHyoji(ProbNo)
            '       変化表示：　次表示
            MaxShikiNo = 3

            ' Inner loop, one pass per command. It is left through Exit Do when CommandWork
            ' reports an accepted answer or when the step budget is exceeded.
            Do

                ' The warning comes 5 steps before the Tekazu limit.
                If MaxShikiNo = Tekazu - 5 Then
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine("もう数回で依頼受付の予定の " & Tekazu & " 回を超えます。")
                    Console.WriteLine("　慌てさせて ごめんなさい。")
                End If

                ' Past the step budget the learner chooses R to retry or N to move on. R lowers
                ' ProbNo by one so that the outer loop's increment lands on the same problem
                ' again. MaxShikiNo goes back to 3 when that problem restarts.
                If MaxShikiNo > Tekazu Then
                    Dim C_Know As String
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine(vbCrLf & "依頼回数が予定の " & Tekazu & " 回を超えました。" & vbCrLf)
                    Do
                        Console.ForegroundColor = ConsoleColor.Yellow : Console.Write("　もう一度挑戦しましょうか(R) 　次の問題へ進みましょうか(N) ? > ")
                        Console.ForegroundColor = ConsoleColor.White : C_Know = Console.ReadLine
                    Loop Until C_Know = "R" Or C_Know = "r" Or C_Know = "N" Or C_Know = "n"
                    If C_Know = "N" Or C_Know = "n" Then
                        MaxShikiNo = 1
                        Exit Do
                    Else
                        ProbNo = ProbNo - 1
                        MaxShikiNo = 1
                        Exit Do
                    End If
                End If
                ' Repeats until a non-empty command arrives. In dialog mode the command is echoed
                ' so the console keeps a record of it.
                Do
                    Console.ForegroundColor = ConsoleColor.Cyan
                    Console.Write(vbCrLf & " 次は ")
                    If SukeShiyoSW = 0 Then
                        Console.ForegroundColor = ConsoleColor.White
                        Command = Console.ReadLine
                        If Command = "" Then
                            Console.ForegroundColor = ConsoleColor.Yellow
                            Console.WriteLine("　　　指示をしてください。")
                        End If
                    Else
                        DB.ShowDialog()
                        Command = Module1.WindowCommand
                        Console.ForegroundColor = ConsoleColor.Gray
                        Console.WriteLine(Command)
                    End If
                Loop Until Command <> ""

                '       コマンドの内部コマンドへの変換
                Command = TransForm(StrConv(Command, VbStrConv.Lowercase + VbStrConv.Narrow), " ", "", 1)
                ' Stored before the words are turned into symbols, so list shows the learner's
                ' wording in normalized form.
                MemCommand(MaxShikiNo) = Command
                Command = MakeInnerOrder1(StrConv(Command, VbStrConv.Lowercase + VbStrConv.Narrow))
                Command = MakeInnerOrder2(Command)

                '       コマンドの判定・実行
                If Not SpecialOrder(Command, MaxShikiNo) Then
                    '       コマンドの分離
                    Call BunriCommand(Command, ShikiNoFront, Comment)

                    '       コマンドの検査
                    If InnerCommandTest(Command, ShikiNoFront, Comment, MaxShikiNo) Then
                        '       コマンドの実行
                        If CommandWork(ProbNo, MaxShikiNo, Command, ShikiNoFront, Comment) Then
                            ' CommandWork returns True only after an S, T or N answer is accepted.
                            ' Leaving the inner loop here moves on to the next problem.
                            Exit Do
                        Else
                            ' CommandWork reports through Comm. "Error" follows a rejected step,
                            ' and "" follows an insertion that numbered its own slots or a failed
                            ' answer check. Any other value means a new equation is at MaxShikiNo
                            ' and its computed form at MaxShikiNo + 1.
                            If Not (Comment = "" Or Comment = "Error") Then
                                '    連立した式が作れた場合の計算処理
                                Console.ForegroundColor = MojiColor
                                Call ShikiHyoji(MaxShikiNo, MemLeftExp(MaxShikiNo, 1), MemRightExp(MaxShikiNo, 1))
                                ' Runs the same command again, this time against slots MaxShikiNo
                                ' + 2 and + 3. Because the argument is an expression, VB passes a
                                ' temporary to the ByRef parameter, so this call leaves MaxShikiNo
                                ' unchanged.
                                Call CommandWork(ProbNo, MaxShikiNo + 2, Command, ShikiNoFront, Comment)
                                ' When simplifying changed the equation, the computed form in slot
                                ' MaxShikiNo + 1 becomes an equation of its own, shown and
                                ' recorded as "[n]c". Example: if slots 4 and 5 differ, both are
                                ' shown and MaxShikiNo ends at 6. If they match, only slot 4 is
                                ' kept and the next command reuses slot 5.
                                If (MemLeftExp(MaxShikiNo, 1) <> MemLeftExp(MaxShikiNo + 1, 1) Or
                                  MemRightExp(MaxShikiNo, 1) <> MemRightExp(MaxShikiNo + 1, 1)) Then
                                    Console.ForegroundColor = ConsoleColor.Yellow
                                    Console.WriteLine(vbCrLf & "[ " & MaxShikiNo & " ]式を計算します。")
                                    MaxShikiNo = MaxShikiNo + 1
                                    MemCommand(MaxShikiNo) = "[" & MaxShikiNo - 1 & "]c"
                                    Console.ForegroundColor = MojiColor
                                    LeftExp = MemLeftExp(MaxShikiNo, 1) : RightExp = MemRightExp(MaxShikiNo, 1)
                                    Call Module1.ShikiHyoji(MaxShikiNo,
                                        LeftExp, RightExp)
                                End If
                                MaxShikiNo = MaxShikiNo + 1
                            End If
                        End If
                    End If
                End If
            Loop
        Loop
    End Sub
    Function CommandWork(
              ByVal PlobNo As Integer, ByRef i As Integer, ByRef _
              Command As String, ByVal ShikiNoFront As Integer, ByRef _
              Comm As String) As Boolean

        Dim Left1 As String
        Dim PLeftExp, PRightExp, LeftExp, RightExp As String
        Dim PShikiNo As Integer
        Dim CompKekka As Boolean = False
        Dim ErrorExit As Boolean = True

        '   解答の前処理
        Console.ForegroundColor = AttentColor
        ' BunriCommand has already upper-cased this character, so a learner's "c" or "m" arrives
        ' here as "C" or "M".
        Left1 = Left(Comm, 1)
        Select Case Left1

                '   移項処理
            Case "+", "-"
                ' A bracket after the sign means adding or subtracting a whole equation rather
                ' than a single term.
                PShikiNo = InStr(Comm, "[", CompareMethod.Binary)    '式番号を含む場合の処理
                If PShikiNo > 0 Then
                    Dim PCommand As String = Mid(Comm, PShikiNo + 1,
                        InStr(Comm, "]", CompareMethod.Binary) - PShikiNo - 1)
                    Dim PCom As String = PCommand
                    CheckOperatorNum(PCom)
                    Dim PNum As Integer = CInt(Val(PCommand))
                    ' The bracket must hold only digits and must name an existing equation.
                    ' Example: "[1]+[2]" gives Comm "+[2]", PCommand "2", PCom "" and PNum 2,
                    ' which is accepted when i is 3 or more.
                    If 0 < PNum And PNum < i And PCom = "" Then
                        '      式の間への挿入　式の書き下しあり
                        Call ShikinoKaGen(i, ShikiNoFront, Comm)
                        ' ShikinoKaGen wrote the combined equation at i and its computed form at
                        ' the next slot, and returned with i pointing at the latter. That slot is
                        ' labelled as a calculation of the one before it, and i moves past it.
                        ' Setting Comm to "" tells MainCalk the slots are already numbered.
                        MemCommand(i) = "[" & i - 1 & "]c"
                        i = i + 1
                        Comm = ""
                    Else
                        Console.ForegroundColor = AttentColor
                        Console.WriteLine(" [ " & PCommand & " ]式はありません。")
                        Comm = "Error"
                    End If
                Else
                    ' A leading minus becomes a minus before a parenthesised term, so the whole
                    ' term is subtracted: "-2y" becomes "-(2y)".
                    If Left(Comm, 1) = "-" Then Comm = "-" & "(" & Right(Comm, Len(Comm) - 1) & ")"
                    '      式への単項の『加減』→ 新規式へ置き換え
                    PLeftExp = MemLeftExp(ShikiNoFront, 1) : LeftExp = MemLeftExp(ShikiNoFront, 2)
                    PRightExp = MemRightExp(ShikiNoFront, 1) : RightExp = MemRightExp(ShikiNoFront, 2)
                    Call MakeDispShiki(PLeftExp, "=", PRightExp, Comm)
                    Call MakeInnerShiki(LeftExp, "=", RightExp, Comm)
                    Call HozonExp(i, PLeftExp, PRightExp,
                        LeftExp, RightExp)

                End If

                '   掛け算，割り算処理
            Case "*", "/"
                '       "["がないとき
                If (InStr(Comm, "[", CompareMethod.Binary) = 0) Then
                    ' Without a bracket, the command multiplies or divides both sides of one
                    ' equation by a number.
                    PLeftExp = MemLeftExp(ShikiNoFront, 1)
                    '           分子の場合があるとき、分母を該当とする。
                    If (InStr(PLeftExp, "×", CompareMethod.Binary) > 0 Or
                        InStr(PLeftExp, "÷", CompareMethod.Binary) > 0) Then
                        ShikiNoFront = ShikiNoFront + 1
                        PLeftExp = MemLeftExp(ShikiNoFront, 1)
                    End If
                    ' Parentheses in the factor are dropped, so "*(-3)" is handled as "*-3".
                    Comm = TransForm(Comm, "(", "", 1)
                    Comm = TransForm(Comm, ")", "", 1)
                    PRightExp = MemRightExp(ShikiNoFront, 1)
                    Call MakeDispShiki(PLeftExp, "=", PRightExp, Comm)
                    Dim index As Integer = InStr(2, Comm, "/")
                    ' Only a single factor is accepted: an operator first, at most one further
                    ' slash, and no further *. Example: in "/2/3" the second slash is at position
                    ' 3 counting from either end, so it passes, while "*2*3" fails.
                    If (Left(Comm, 1) = "/" Or Left(Comm, 1) = "*") And
                        (index = InStrRev(Comm, "/") Or 0 = index) And
                        0 = InStr(2, Comm, "*") Then
                        '       分数で割る時は、逆数を掛ける処理
                        If (index > 0 And Left(Comm, 1) = "/") Then
                            Dim CheckSign As String = Mid(Comm, 2, 1)
                            If (CheckSign = "-" Or CheckSign = "+") Then
                                Comm = "*" & Mid(Comm, 2, 1) &
                                         Right(Comm, Len(Comm) - index) & "/" &
                                         Mid(Comm, 3, index - 3)
                            Else
                                Comm = "*" &
                                    Right(Comm, Len(Comm) - index) & "/" &
                                    Mid(Comm, 2, index - 2)
                            End If
                        End If
                        '      式への単項の掛け算，割り算 → 新規式へ置き換え
                        LeftExp = MemLeftExp(ShikiNoFront, 2)
                        RightExp = MemRightExp(ShikiNoFront, 2)
                        Call MakeInnerShiki(LeftExp, "=", RightExp, Comm)
                        Call HozonExp(i, PLeftExp, PRightExp,
                            LeftExp, RightExp)
                    Else
                        Console.ForegroundColor = AttentColor
                        Console.WriteLine(" 掛け算・割り算する数の解釈ができません。")
                        Comm = "Error"
                    End If

                Else
                    ' A bracket in a * or / command names an equation, and products of equations
                    ' are refused.
                    Console.ForegroundColor = AttentColor
                    Console.WriteLine(" 式 どうしの 掛け算・割り算 はできません。")
                    Comm = "Error"

                End If
                '   内部式から該当項を抜き出し『移項』する。
            Case "M"
                ' Both stored forms go through ForDisp and ForIn again before the move. The inner
                ' form passed to HozonExp is then rebuilt from the moved display form.
                PLeftExp = ForDisp(MemLeftExp(ShikiNoFront, 1)) : LeftExp = ForIn(MemLeftExp(ShikiNoFront, 2))
                PRightExp = ForDisp(MemRightExp(ShikiNoFront, 1)) : RightExp = ForIn(MemRightExp(ShikiNoFront, 2))
                ' IKOU edits PLeftExp and PRightExp in place. It returns False when the term, with
                ' the given sign, appears on neither side.
                If Not IKOU(PLeftExp, PRightExp,
                    Right(Comm, Len(Comm) - 1)) Then
                    Console.ForegroundColor = AttentColor
                    Console.WriteLine(" 該当する項がありません。")
                    Comm = "Error"
                Else
                    LeftExp = ForIn(PLeftExp)
                    RightExp = ForIn(PRightExp)
                    Call HozonExp(i, PLeftExp, PRightExp,
                        LeftExp, RightExp)
                End If

                '   内部式での『代入』処理手順づくり
            Case "I"
                PLeftExp = MemLeftExp(ShikiNoFront, 1) : LeftExp = MemLeftExp(ShikiNoFront, 2)
                PRightExp = MemRightExp(ShikiNoFront, 1) : RightExp = MemRightExp(ShikiNoFront, 2)

                Call HozonExp(i, PLeftExp, PRightExp,
                    LeftExp, RightExp)
                '   内部式の記憶
                If Not Dainyu(i, ShikiNoFront, Comm) Then
                    ' Comm is "I[n]". Dropping two characters and then the closing bracket leaves
                    ' n: "I[2]" gives "2]" and then "2".
                    Comm = Right(Comm, Len(Comm) - 2)
                    PShikiNo = Left(Comm, Len(Comm) - 1)
                    Console.ForegroundColor = AttentColor
                    Console.WriteLine(" [ " & PShikiNo & " ]式が代入できる形ではない、" & vbCrLf &
                        "あるいは [ " & ShikiNoFront & " ]式に代入できる変数(文字)がないかです。")
                    Comm = "Error"
                End If

                '   式の計算
            Case "C"
                '       Command = [2]式を計算するの解釈
                LeftExp = MemLeftExp(ShikiNoFront, 2)
                RightExp = MemRightExp(ShikiNoFront, 2)
                If LeftExp = "" Or RightExp = "" Then
                    LeftExp = CalkExpression("(" & MemLeftExp(ShikiNoFront + 1, 2) & ")")
                    RightExp = CalkExpression("(" & MemRightExp(ShikiNoFront + 1, 2) & ")")
                Else
                    LeftExp = CalkExpression("(" & MemLeftExp(ShikiNoFront, 2) & ")")
                    RightExp = CalkExpression("(" & MemRightExp(ShikiNoFront, 2) & ")")
                End If
                Call HozonExp(i, LeftExp, RightExp,
                     LeftExp, RightExp)
                ' An unchanged result means nothing was computable. The new slot is still written,
                ' but Comm "Error" keeps MainCalk from numbering it.
                If LeftExp = MemLeftExp(ShikiNoFront, 1) And RightExp = MemRightExp(ShikiNoFront, 1) Then
                    Console.ForegroundColor = AttentColor
                    Console.WriteLine(" [ " & ShikiNoFront & " ]式に、計算できる部分はありません。")
                    Comm = "Error"
                End If

                '   解答への道の問い
            Case "S"
                ' An S command must name the second equation as "S[n]", which is at least four
                ' characters.
                If Len(Comm) < 4 Then
                    Console.ForegroundColor = ConsoleColor.Magenta
                    Console.WriteLine(" 解となるもう一方の式を指定してください。")
                    Comm = "Error"
                ElseIf CompareAnswer(ShikiNoFront, Comm, PlobNo) Then
                    '   解答時：正答，エンドのあいさつ，次の問題の待機設定 
                    Call SeikaiHyoji(PlobNo, 0)
                    Console.ForegroundColor = MojiColor
                    ' After a correct answer one line is read. "bye_now", in any case or width,
                    ' ends the program; anything else moves on to the next problem.
                    Command = Console.ReadLine
                    If StrConv(Command, VbStrConv.Lowercase + VbStrConv.Narrow) = "bye_now" Then
                        End
                    End If
                    CompKekka = True
                Else
                    Console.ForegroundColor = ConsoleColor.Magenta
                    Console.WriteLine(" [" & ShikiNoFront & "]式と" & Right(Comm, Len(Comm) - 1) & "式では、解になりません。")
                    Comm = ""
                End If
            Case "T"
                ' ReadProblem reduces an indeterminate or impossible answer to the single letter
                ' "T" or "N", so this check is an exact match.
                If Answer(PlobNo) = "T" Then
                    Call SeikaiHyoji(PlobNo, 1)
                    Console.ForegroundColor = MojiColor
                    Command = Console.ReadLine
                    If StrConv(Command, VbStrConv.Lowercase + VbStrConv.Narrow) = "bye_now" Then
                        End
                    End If
                    CompKekka = True
                Else
                    Console.ForegroundColor = ConsoleColor.Magenta
                    Console.WriteLine("　この方程式は、< 不定 > ではありません。")
                    Comm = ""
                End If
            Case "N"
                If Answer(PlobNo) = "N" Then
                    Call SeikaiHyoji(PlobNo, 2)
                    Console.ForegroundColor = MojiColor
                    Command = Console.ReadLine
                    If StrConv(Command, VbStrConv.Lowercase + VbStrConv.Narrow) = "bye_now" Then
                        End
                    End If
                    CompKekka = True
                Else
                    Console.ForegroundColor = ConsoleColor.Magenta
                    Console.WriteLine("　この方程式は、< 不能 > ではありません。")
                    Comm = ""
                End If

                '   解読不明コマンド
            Case Else
                Console.ForegroundColor = ConsoleColor.Magenta
                Console.WriteLine(" [ " & ShikiNoFront & " ]式への、適切な指示ではありません。")
                Comm = "Error"
        End Select

        ' ErrorExit starts True and no branch changes it. Every call therefore ends by computing
        ' slot i's inner form and storing the result, in both columns, at slot i + 1.
        If ErrorExit Then
            PLeftExp = CalkExpression("(" & MemLeftExp(i, 2) & ")")
            PRightExp = CalkExpression("(" & MemRightExp(i, 2) & ")")
            Call HozonExp(i + 1, PLeftExp, PRightExp,
                               PLeftExp, PRightExp)
        End If

        CommandWork = CompKekka
    End Function

    ''' <summary>
    ''' Adds equation j to equation ShikiNoFront, or subtracts it, side by side. The combined
    ''' "(a)+(b)" is stored at slot i in both forms. The two equations are then printed one above
    ''' the other with the operator, a rule line and the label [i], and the computed form is stored
    ''' and shown at i + 1. Because i is ByRef, it returns one higher.
    ''' </summary>
    Sub ShikinoKaGen(ByRef i As Integer, ByVal ShikiNoFront As Integer, ByVal Comm As String)
        '        式の間への挿入　式の書き下し処理
        Dim p, j, k, kMae As Integer
        Dim PLE, InLE, PLE1, PLE2, InLE1, InLE2, _
        PRE, InRE, InRE1, InRE2, PRE1, PRE2, KugiriLine As String

        p = InStr(Comm, "[")
        ' Comm looks like "+[2]". The digits between the brackets name the second equation, here
        ' 2.
        j = Val(Mid(Comm, p + 1, InStr(Comm, "]") - p - 1))
        k = 0

        InLE1 = MemLeftExp(ShikiNoFront, 2)
        InLE2 = MemLeftExp(j, 2)
        InLE = "(" & InLE1 & ")" & Left(Comm, 1) & "(" & InLE2 & ")"
        PLE1 = MemLeftExp(ShikiNoFront, 1)
        PLE2 = MemLeftExp(j, 1)
        PLE = "(" & PLE1 & ")" & Left(Comm, 1) & "(" & PLE2 & ")"

        InRE1 = MemRightExp(ShikiNoFront, 2)
        InRE2 = MemRightExp(j, 2)
        InRE = "(" & InRE1 & ")" &
            Left(Comm, 1) & "(" & InRE2 & ")"
        PRE1 = MemRightExp(ShikiNoFront, 1)
        PRE2 = MemRightExp(j, 1)
        PRE = "(" & PRE1 & ")" &
            Left(Comm, 1) & "(" & PRE2 & ")"

        '    式の記憶
        Call HozonExp(i, PLE, PRE,
                         InLE, InRE)
        k = 0
        ' k starts at 0, so the first equation is printed on complete lines. The second call gets
        ' a nonzero k and ends without a newline, so the rule line follows it directly.
        Call ShikinoKagenHyoji("　", PLE1,
                            PRE1, k)
        kMae = k
        Call ShikinoKagenHyoji(StrConv(Left(Comm, 1), VbStrConv.Lowercase + VbStrConv.Wide),
                PLE2, PRE2, k)
        ' The rule is drawn in full-width dashes, as wide as the wider of the two main rows.
        If (k < kMae) Then
            k = kMae
        End If
        KugiriLine = ""
        For j = 1 To k
            KugiriLine = KugiriLine & "―"
        Next
        Console.Write(vbCrLf & KugiriLine)
        Console.WriteLine("   ・・・ [" & i & "]")
        i = i + 1

        InLE = CalkExpression(InLE)
        InRE = CalkExpression(InRE)

        Call ShikiHyoji(i, InLE,
            InRE)
        Console.WriteLine()
        Call HozonExp(i, InLE, InRE,
            InLE, InRE)
    End Sub

    ''' <summary>
    ''' Prints one equation for ShikinoKaGen: three rows (numerator, main, denominator) when either
    ''' side has a fraction, otherwise one row. With L = 0 the output ends in a newline. Any other L
    ''' puts Enzan and "）" before the last row and leaves the cursor on that line. L comes back
    ''' holding the ZENBytes width of the main row.
    ''' </summary>
    Function ShikinoKagenHyoji(ByVal Enzan As String, ByVal LeftExp As String, ByVal RightExp As String, ByRef L As Integer) As Integer
        Dim LeftSlash As Boolean
        Dim PshiLE, PkaLE, PshiRE, PboLE, PkaRE, PboRE As String
        PshiLE = "" : PkaLE = "" : PboLE = ""
        PshiRE = "" : PkaRE = "" : PboRE = ""

        LeftSlash = JointHenS(LeftExp, PshiLE, PkaLE, PboLE)
        Dim RightSlash As Boolean = JointHenS(RightExp, PshiRE, PkaRE, PboRE)

        Console.ForegroundColor = MojiColor
        If (LeftSlash Or RightSlash) Then
            PshiLE = "　　" & PshiLE & "   " & PshiRE
            Console.WriteLine(PshiLE)
            PkaLE = "　　" & PkaLE & " = " & PkaRE
            Console.WriteLine(PkaLE)
            If L = 0 Then
                PboLE = "　　" & PboLE & "   " & PboRE
                Console.WriteLine(PboLE)
            Else
                PboLE = Enzan & "）" & PboLE & "   " & PboRE
                Console.Write(PboLE)
            End If

        Else
            If L = 0 Then
                PkaLE = Enzan & "　" & PkaLE & " = " & PkaRE
                Console.WriteLine(PkaLE)
            Else
                PkaLE = Enzan & "）" & PkaLE & " = " & PkaRE
                Console.Write(PkaLE)
            End If
        End If
        L = ZENBytes(PkaLE)
    End Function
    ''' <summary>
    ''' Substitutes equation n, named as "I[n]", into equation ShikiNoFront and stores the result at
    ''' slot i. The first SubDainyu pass puts n's inner form into the target's display strings, and
    ''' HozonExp turns those into the new inner form with ForIn. The second pass puts n's display
    ''' form into the target's display form. If either pass fails, False is returned and nothing is
    ''' stored.
    ''' </summary>
    Function Dainyu(ByVal i As Integer, ByVal ShikiNoFront As Integer, ByVal comm As String) As Boolean
        '        内部式での『代入』処理　内部表現の変数にある式を代入する
        Dim nn As Integer
        Dim RLeftExp, RRightExp, LeftExp, RightExp, PLeftExp, PRightExp As String

        LeftExp = "" : RightExp = ""
        PLeftExp = "" : PRightExp = ""

        ' comm is "I[n]". The characters from the third up to the one before the final bracket are
        ' n: "I[12]" gives 12.
        nn = CInt(Mid(comm, 3, Len(comm) - 3))
        RLeftExp = MemLeftExp(nn, 2) : RRightExp = MemRightExp(nn, 2)
        LeftExp = MemLeftExp(ShikiNoFront, 1) : RightExp = MemRightExp(ShikiNoFront, 1)

        If Not SubDainyu(RLeftExp, RRightExp,
                    LeftExp, RightExp) Then
            Dainyu = False
            Exit Function
        End If

        RLeftExp = MemLeftExp(nn, 1) : RRightExp = MemRightExp(nn, 1)
        PLeftExp = MemLeftExp(ShikiNoFront, 1) : PRightExp = MemRightExp(ShikiNoFront, 1)

        If Not SubDainyu(RLeftExp, RRightExp,
             PLeftExp, PRightExp) Then
            Dainyu = False
            Exit Function
        End If

        Call HozonExp(i, PLeftExp, PRightExp,
                        LeftExp, RightExp)
        Dainyu = True
    End Function
    ''' <summary>
    ''' The source equation must have a single letter alone on one side, such as y = 2x+1. That
    ''' letter and the other side are then substituted into the target. Example: source y = 2x+1 and
    ''' target 3x+y = 7 give 3x+(2x+1) = 7.
    ''' </summary>
    Function SubDainyu(ByVal DLExp As String, ByVal DRExp As String,
              ByRef CLeftExp As String, ByRef CRightExp As String) As Boolean
        Dim DS, DSExp As String
        DS = "" : DSExp = ""

        If Len(DLExp) = 1 And Char.IsLetter(DLExp) Then
            DS = DLExp
            DSExp = DRExp
        ElseIf Len(DRExp) = 1 And Char.IsLetter(DRExp) Then
            DS = DRExp
            DSExp = DLExp
        Else
            SubDainyu = False
            Exit Function
        End If
        ' VB's Or evaluates both calls, so the letter is replaced on both sides of the target. The
        ' result is True when either side contained it.
        If SubSubDainyu(DS, DSExp, CLeftExp) Or
         SubSubDainyu(DS, DSExp, CRightExp) Then
            SubDainyu = True
        Else
            SubDainyu = False
        End If
    End Function
    ''' <summary>
    ''' Replaces each occurrence of the one-character S in Exp with "(SExp)". Scanning from the
    ''' right means an insertion only shifts text already visited, so the positions still to check
    ''' stay valid.
    ''' </summary>
    Function SubSubDainyu(ByVal S As String, ByVal SExp As String, ByRef Exp As String) As Boolean
        Dim C As Integer

        C = Len(Exp)
        SubSubDainyu = False
        Do Until C = 0
            If Mid(Exp, C, 1) = S Then
                Exp = Left(Exp, C - 1) & "(" & SExp & ")" &
                                 Right(Exp, Len(Exp) - C)
                SubSubDainyu = True
            End If
            C = C - 1
        Loop
    End Function
    ''' <summary>
    ''' Takes a value from equation i and from the equation named in "S[n]". The value is the right
    ''' side's inner form when the left side starts with a letter, otherwise the left side's display
    ''' form. The pair "(a,b)" is compared, in either order, with the part of Answer(j) after "=".
    ''' Which variable each value belongs to is not compared. [n] must be an equation already
    ''' made.
    ''' </summary>
    Function CompareAnswer(ByVal i As Integer, ByVal Comm As String, ByVal j As Integer) As Boolean
        Dim PAnswe, MemAnswer1, MemAnswer2 As String
        Dim C As String
        Dim SikiNo As Integer
        C = MemLeftExp(i, 1)
        If Char.IsLetter(C) Then
            C = MemRightExp(i, 2)
        End If
        If Left(C, 1) = "+" Then
            C = Right(C, Len(C) - 1)
        End If
        ' Comm is "S[n]". Val of the text between the brackets gives n.
        SikiNo = CInt(Val(Mid(Comm, 3, Len(Comm) - 3)))
        If SikiNo > 0 And SikiNo < MaxShikiNo Then
            PAnswe = MemLeftExp(SikiNo, 1)
            If Char.IsLetter(PAnswe) Then
                PAnswe = MemRightExp(SikiNo, 2)
            End If
            If Left(PAnswe, 1) = "+" Then
                PAnswe = Right(PAnswe, Len(PAnswe) - 1)
            End If
            MemAnswer1 = "(" & C & "," & PAnswe & ")"
            MemAnswer2 = "(" & PAnswe & "," & C & ")"
            C = Answer(j)
            ' "+" is removed from the second character onward, so a stored answer of
            ' "(x,y)=(+2,-1)" is compared as "(2,-1)".
            C = Right(C, Len(C) - InStr(C, "="))
            C = TransForm(C, "+", "", 2)
            If C = MemAnswer1 Or C = MemAnswer2 Then
                KaiHyoji(Answer(j))
                CompareAnswer = True
                Exit Function
            Else
                CompareAnswer = False
                Exit Function
            End If
        Else
            CompareAnswer = False
        End If
    End Function
    ''' <summary>
    ''' Prints the answer string in full-width characters, building numerator, main and denominator
    ''' rows with PartsBunsu so that fractional values appear stacked. Example: "(x,y)=(1/2,3)" puts
    ''' １ over a rule over ２ for the first value. When neither value has a slash, only the main row
    ''' is printed.
    ''' </summary>
    Sub KaiHyoji(ByVal Exp As String)
        Dim Atai1, Left1 As String
        Dim i, j, k, iSlash As Integer
        Dim Gyou(4) As String

        ' Gyou(3) is the numerator row, Gyou(2) the main row and Gyou(1) the denominator row,
        ' matching PartsBunsu's Shi, Ka and Bo.
        Exp = StrConv(Exp, VbStrConv.Lowercase + VbStrConv.Wide)
        i = InStr(Exp, "＝")
        PartsBunsu(Left(Exp, i), Gyou(3), Gyou(2), Gyou(1))
        Exp = Right(Exp, Len(Exp) - i)
        j = InStr(Exp, "，")
        ' Atai1 is the first value, between the opening parenthesis and the full-width comma. Exp
        ' keeps the second value, without the closing parenthesis.
        Atai1 = Mid(Exp, 2, j - 2)
        Exp = Mid(Exp, j + 1, Len(Exp) - j - 1)
        PartsBunsu("（　", Gyou(3), Gyou(2), Gyou(1))
        Left1 = Left(Atai1, 1)
        If Left1 = "－" Or Left1 = "＋" Then
            PartsBunsu(Left1, Gyou(3), Gyou(2), Gyou(1))
            Atai1 = Right(Atai1, Len(Atai1) - 1)
        End If
        iSlash = InStr(Atai1, "／")
        If iSlash > 0 Then
            PartsBunsu(Left(Atai1, iSlash - 1), Right(Atai1, Len(Atai1) - iSlash),
                Gyou(3), Gyou(2), Gyou(1))
        Else
            PartsBunsu(Atai1, Gyou(3), Gyou(2), Gyou(1))
        End If
        PartsBunsu("　，", Gyou(3), Gyou(2), Gyou(1))
        Left1 = Left(Exp, 1)
        If Left1 = "－" Or Left1 = "＋" Then
            PartsBunsu(Left1, Gyou(3), Gyou(2), Gyou(1))
            Exp = Right(Exp, Len(Exp) - 1)
        End If
        k = InStr(Exp, "／")
        If k > 0 Then
            PartsBunsu(Left(Exp, k - 1), Right(Exp, Len(Exp) - k),
                Gyou(3), Gyou(2), Gyou(1))
        Else
            PartsBunsu(Exp, Gyou(3), Gyou(2), Gyou(1))
        End If
        PartsBunsu("　）", Gyou(3), Gyou(2), Gyou(1))
        If (iSlash + k) > 0 Then
            Console.WriteLine(Gyou(3))
            Console.WriteLine(Gyou(2))
            Console.WriteLine(Gyou(1))
        Else
            Console.WriteLine(vbCrLf & Gyou(2))
        End If
    End Sub
    ''' <summary>
    ''' AC 1 and AC 2 add the indeterminate or impossible remark, and 0 adds none. Problem numbers
    ''' divisible by five get the longer cheer: for PN 10, 5 * Int(10 / 5) = 10.
    ''' </summary>
    Sub SeikaiHyoji(ByVal PN As Integer, ByVal AC As Integer)
        Console.ForegroundColor = AttentColor
        If AC = 1 Then
            Console.WriteLine(vbCrLf & "  そうです。不定です。いろんな答えが考えられますよね。")
        End If
        If AC = 2 Then
            Console.WriteLine(vbCrLf & "  その通り。不能です。どんな数でも無理ですよね。")
        End If
        If 5 * Int(PN / 5) = PN Then
            Console.WriteLine(vbCrLf & "   Good !!  正解が導かれました。　・・・　やったね。！！！" & vbCrLf)
        Else
            Console.WriteLine(vbCrLf & "   Good !!  正解が導かれました。" & vbCrLf)
        End If
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine("  次の出題は、[Enter]キー // 終了は "" bye_now "" を入力してください。" & vbCrLf)
        Console.ForegroundColor = PromptColor
        Console.Write("      [Enter]   or   bye_now  ? ")
    End Sub
    ''' <summary>
    ''' Clears slots 1 to Tekazu + 3, the arrays' upper bound; slot 0 is never used.
    ''' </summary>
    Sub InitMemory(ByVal Tekazu)
        Dim i As Integer
        '        記憶メモリー配列のクリヤー
        For i = 1 To Tekazu + 3
            MemLeftExp(i, 1) = "" : MemRightExp(i, 1) = ""
            MemLeftExp(i, 2) = "" : MemRightExp(i, 2) = ""
            MemCommand(i) = ""
        Next
    End Sub

    ''' <summary>
    ''' Compares only the counts of "(" and ")", so it passes whenever the totals match, whatever
    ''' the order. An empty string passes.
    ''' </summary>
    Function JigenKensaMaru(ByVal Ch As String) As Boolean
        '        変数，式の括弧次元検査関数
        Dim i, k As Integer
        Dim Moji As String
        i = Len(Ch) : k = 0
        Do Until i = 0
            Moji = Mid(Ch, i, 1)
            If Moji = "(" Then
                k = k + 1
            End If
            If Moji = ")" Then
                k = k - 1
            End If
            i = i - 1
        Loop
        If k = 0 Then
            JigenKensaMaru = True
        Else
            JigenKensaMaru = False
        End If
    End Function
    ''' <summary>
    ''' Same count check, for square brackets.
    ''' </summary>
    Function JigenKensaKaku(ByVal Ch As String) As Boolean
        '        変数，式の括弧次元検査関数
        Dim i, k As Integer
        Dim Moji As String
        i = Len(Ch) : k = 0
        Do Until i = 0
            Moji = Mid(Ch, i, 1)
            If Moji = "[" Then
                k = k + 1
            End If
            If Moji = "]" Then
                k = k - 1
            End If
            i = i - 1
        Loop
        If k = 0 Then
            JigenKensaKaku = True
        Else
            JigenKensaKaku = False
        End If
    End Function

    ''' <summary>
    ''' Handles whole-line commands. It returns True when the command was dealt with here, and
    ''' MainCalk then reads the next one. All other commands return False, including the
    ''' indeterminate and impossible answers, which are rewritten as "[1]T" or "[1]N" and then go
    ''' through the normal checks against equation 1.
    ''' </summary>
    Function SpecialOrder(ByRef Command As String, ByRef MaxShikiNo As Integer) As Boolean
        Dim i As Integer
        Dim LeftExp, RightExp As String
        Dim p As Process
        SpecialOrder = True
        Select Case Command
            Case "exit"
                Console.ForegroundColor = AttentColor
                Console.Write("ここで終わりにしますか( Yes or No )？")
                Console.ForegroundColor = MojiColor
                ' Only "yes", after lower-casing and narrowing, ends the program; any other reply
                ' carries on.
                Command = StrConv(Console.ReadLine, VbStrConv.Lowercase + VbStrConv.Narrow)
                If Command = "yes" Then
                    Console.WriteLine(" ・・・　See You Again !!" & vbCrLf)
                    End
                End If
                Console.ForegroundColor = AttentColor
                Console.WriteLine(vbCrLf & "続けます！")
            Case "list"
                If MaxShikiNo > 0 Then
                    Console.ForegroundColor = MojiColor
                    ' Lists equations 1 to MaxShikiNo - 1, with each command's text aligned at
                    ' column ProbKazu.
                    For i = 1 To MaxShikiNo - 1
                        LeftExp = TransExpforDisp(MemLeftExp(i, 1))
                        RightExp = TransExpforDisp(MemRightExp(i, 1))
                        Console.Write("[ " & i & " ]  " & LeftExp & " = " & RightExp)
                        Console.SetCursorPosition(ProbKazu, Console.CursorTop)
                        Console.WriteLine(": " & MemCommand(i))
                    Next
                End If
            Case "help"
                p = New Process
                ' The file name is relative, so it is looked up in the current directory and
                ' opened with the program associated with .mht; on Unix xdg-open is the one that
                ' opens it, since Mono refuses to start a document itself.
                p.StartInfo.FileName = HelpHtmlFile
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    p.StartInfo.FileName = "xdg-open"
                    p.StartInfo.Arguments = """" & HelpHtmlFile & """"
                End If
                p.Start()
            Case "不定", "ふてい", "t", "不定で"
                Command = "[1]T"

                SpecialOrder = False
            Case "不能", "ふのう", "n", "不能で"
                Command = "[1]N"

                SpecialOrder = False
            Case "助さん", "すけさん", "sukesan"
                SukeShiyoSW = 1

            Case "隠さん", "かくさん", "kakusan"
                SukeShiyoSW = 0

            Case Else
                SpecialOrder = False
        End Select
    End Function
    ''' <summary>
    ''' For list, square brackets around a sum become parentheses and all other square brackets are
    ''' dropped. Example: "2[x+1]" becomes "2(x+1)" and "[3]x" becomes "3x". The scan restarts after
    ''' each closing bracket and stops when no "[" is left past r.
    ''' </summary>
    Function TransExpforDisp(ByVal Exp As String) As String
        Dim r, s As Integer
        r = 1
        Do
            s = InStr(r, Exp, "[")
            Dim t As Integer = InStr(r, Exp, "]")
            Dim I As Integer = InStr(r, Exp, "+")
            Dim II As Integer = InStr(r, Exp, "-")
            If (s < I And I < t) Or (s < II And II < t) Then
                Exp = Left(Exp, s - 1) & "(" &
                    Mid(Exp, s + 1, t - s - 1) & ")" &
                    Right(Exp, Len(Exp) - t)
            End If
            r = t + 1
        Loop Until s = 0
        Exp = TransForm(Exp, "[", "", 1)
        Exp = TransForm(Exp, "]", "", 1)
        TransExpforDisp = Exp
    End Function
    ''' <summary>
    ''' Checks a command before CommandWork runs it. The checks run in order; the first one that
    ''' fails prints its message and returns False. On failure MemCommand(i) is blanked, so list
    ''' does not show the rejected text. i is the next free slot, so a valid equation number lies
    ''' between 1 and i - 1.
    ''' </summary>
    Function InnerCommandTest(ByVal Command As String, ByVal ShikiNoFront As Integer, _
            ByVal Comm As String, ByVal i As Integer) As Boolean
        Dim Left1 As String
        InnerCommandTest = True
        If Command = "不定です。" Then
            Command = "T"
        ElseIf Command = "不能です。" Then
            Command = "N"
            '   共通の可能性のある誤り検査
        ElseIf InStr(Command, "[") > 1 Then
            Console.ForegroundColor = ErrorColor
            Console.WriteLine(" 不明な指示です。")
            InnerCommandTest = False
            Comm = ""
        ElseIf InStr(Command, "[") = 0 Or _
                InStr(Command, "[") > InStr(Command, "]") Then
            Console.ForegroundColor = ErrorColor
            Console.WriteLine(" 式の指定がありません。")
            InnerCommandTest = False
        ElseIf InStr(Command, "]") = Len(Command) Then
            Console.ForegroundColor = ErrorColor
            If ShikiNoFront < 1 Or i <= ShikiNoFront Then
                If Len(Command) = 2 Then
                    Console.WriteLine("式の指定がありません。")
                Else
                    Console.WriteLine(" [ " & ShikiNoFront & " ]式はありません。")
                End If
            Else
                Console.WriteLine(" [ " & ShikiNoFront & " ]式への指示がありません。")
            End If

            InnerCommandTest = False
        ElseIf (InStr(Comm, "(") > 0 Or InStr(Comm, ")") > 0) AndAlso Not JigenKensaMaru(Comm) Then
            Console.ForegroundColor = ErrorColor
            Console.WriteLine(" 指示の括弧()に過不足があります。")
            InnerCommandTest = False
        ElseIf (InStr(Comm, "[") > 0 Or InStr(Comm, "]") > 0) AndAlso Not JigenKensaKaku(Comm) Then
            Console.ForegroundColor = ErrorColor
            Console.WriteLine(" 指示の括弧[ ]に過不足があります。")
            InnerCommandTest = False
            '   コマンドの内容の検査
        Else
            ' ShikiNoFront must name an existing equation, from 1 to i - 1.
            Select Case ShikiNoFront
                Case Is >= i
                    Console.ForegroundColor = ErrorColor
                    Console.WriteLine(" [ " & ShikiNoFront & " ]式は、ありません。")
                    InnerCommandTest = False

                Case Is <= 0
                    Console.ForegroundColor = ErrorColor
                    Console.WriteLine(" 式番号に異常があります。")
                    InnerCommandTest = False
                Case Else
                    Left1 = Left(Comm, 1)
                    Select Case Left1
                        Case "+", "-", "*", "/", "M", "I"
                            If CheckOperator(Right(Comm, Len(Comm) - 1)) And
                                    Left(Comm, 1) <> "I" Then
                                Console.ForegroundColor = ErrorColor
                                Console.WriteLine(" 指示に、解釈できない文(文字)が含まれています。")
                                InnerCommandTest = False
                                GoTo TestEnd
                            End If
                            If Left(Comm, 1) = "I" Then
                                If Not (Mid(Comm, 2, 1) = "[" And Right(Comm, 1) = "]") Then
                                    Console.ForegroundColor = ErrorColor
                                    Console.WriteLine(" 指示に、代入する式名がないか、式の指定に間違いがあります。")
                                    InnerCommandTest = False
                                    GoTo TestEnd
                                End If
                                If Len(Comm) < 4 Then
                                    Console.ForegroundColor = ErrorColor
                                    Console.WriteLine(" 代入する式の指定がありません。")
                                    InnerCommandTest = False
                                    GoTo TestEnd
                                End If
                                ' For I, the number inside "I[n]" must name an existing equation
                                ' other than the target.
                                Dim SN As Integer = CInt(Mid(Comm, 3, Len(Comm) - 3))
                                If SN < 1 Or SN >= MaxShikiNo Then
                                    Console.ForegroundColor = ErrorColor
                                    Console.WriteLine(" 該当する [" & SN & "]式 がありません。")
                                    InnerCommandTest = False
                                    GoTo TestEnd
                                End If
                                If ShikiNoFront = SN Then
                                    Console.ForegroundColor = ErrorColor
                                    Console.WriteLine(" 代入する式[" & SN & "] と 代入される式 が同じです。")
                                    InnerCommandTest = False
                                    GoTo TestEnd
                                End If
                            End If
                            ' Any "/0" in the instruction is refused, for example "*3/0".
                            If InStr(Comm, "/0") <> 0 Then
                                Console.ForegroundColor = AttentColor
                                Console.WriteLine(" 分母が 0 は計算できません。")
                                InnerCommandTest = False
                                GoTo TestEnd
                            ElseIf (Left1 = "*" Or Left1 = "+" Or Left1 = "-") And _
                                InStr(3, Comm, "/-") > 0 Then
                                Console.ForegroundColor = AttentColor
                                Console.WriteLine(" 分母に負の数は使えません。分子に付けてください。")
                                InnerCommandTest = False
                                GoTo TestEnd
                            ElseIf Left1 = "*" And InStr(1, Comm, "*/") > 0 Then
                                Console.ForegroundColor = ErrorColor
                                Console.WriteLine(" 掛け算する数が、見つかりません。")
                                InnerCommandTest = False
                                GoTo TestEnd
                            ElseIf Left1 = "*" Or Left1 = "/" Then
                                Dim str1, str2 As String
                                str2 = InStr(3, Comm, "+")
                                str1 = InStr(3, Comm, "-")
                                If str2 > 0 Or str1 > 0 Then
                                    Console.ForegroundColor = ErrorColor
                                    If InStr(2, Comm, "(") > 0 Then
                                        Console.WriteLine(" カッコを取って 依頼してみてください。")
                                    Else
                                        Console.WriteLine(" この掛け算・割り算はできません。")
                                    End If
                                    InnerCommandTest = False
                                    GoTo TestEnd
                                End If
                            End If
                            If Len(Comm) = 1 And Comm <> "I" Then
                                Console.ForegroundColor = ErrorColor
                                Console.WriteLine(" どのような式(数)を使うのか が分かりません。")
                                InnerCommandTest = False
                            End If

                            '    この時点ではキー入力指示だけ
                        Case "C"
                            ' For C, at most one character may follow the first ")". With no ")",
                            ' the whole instruction may be one character long, such as "C" alone.
                            If InStr(Comm, ")") + 1 < Len(Comm) Then
                                Console.ForegroundColor = ErrorColor
                                Console.WriteLine(" 計算以降の指示がわかりません。")
                                InnerCommandTest = False
                            End If

                    End Select
            End Select
        End If
' Every failing check above either jumps or falls through to this point, so a rejected command
' does not stay in MemCommand.
TestEnd:
        If Not InnerCommandTest Then
            MemCommand(i) = ""
        End If
    End Function
    ''' <summary>
    ''' Simplifies an expression: it converts it to the inner term form, distributes coefficients
    ''' over parentheses, adds like terms, and converts the result back for display. "(0)" is
    ''' returned directly as "0".
    ''' </summary>
    Function CalkExpression(ByVal ss As String) As String
        '        式の計算の実行
        If ss = "(0)" Then
            ss = 0
        Else
            ss = Trans_InnerForm(ss)
            ss = Calk_Expression(ss)
            ss = Trans_OuterForm(ss)
        End If
        CalkExpression = ss
    End Function
    ''' <summary>
    ''' Rewrites an expression so that each term starts with "+" and carries an explicit numeric
    ''' coefficient and a denominator. Example: "2x-y" becomes "+2x+-1y" before the denominators are
    ''' added.
    ''' </summary>
    Function Trans_InnerForm(ByVal ss As String) As String
        '        表示用の式を内部表現へ変換する関数
        ss = StrConv(ss, VbStrConv.Lowercase + VbStrConv.Narrow)
        If ss <> "" Then
            ss = TransForm(ss, " ", "", 1)
            ss = KakkoKakko(ss)
            ss = TransFormDouble(ss, "++", "+", 1)
            If Left(ss, 1) <> "+" Then
                ss = "+" & ss
            End If
            ' Both replacements start at the third character. A leading "+-", made when a "+" was
            ' put before a leading minus, is left alone, and each later "-" ends up with exactly
            ' one "+" before it, so "+" alone separates terms.
            ss = TransForm(ss, "+-", "-", 3)
            ss = TransForm(ss, "-", "+-", 3)
            ' A coefficient of 1 is written out before parentheses, and "((" gets "+1" between the
            ' two, so each "(" has a number in front of it.
            ss = TransForm(ss, "+(", "+1(", 1)
            ss = TransForm(ss, "-(", "-1(", 2)
            ss = TransForm(ss, "((", "(+1(", 1)
            '        式の記式の整理
            ss = TransFormNum(ss)
            ss = TransFormStr(ss)
            '        分子の積を分母の積に変換し、内部表記へ
            ss = TransDenomi(ss)

            '        分数の分子が分数の場合の表現
            ss = TransDoubleDenomi(ss)
        End If

        Trans_InnerForm = ss
    End Function
    ''' <summary>
    ''' Works like TransForm, but the next search starts at the last character of the replacement,
    ''' so runs collapse completely: "2x+++3" becomes "2x+3".
    ''' </summary>
    Function TransFormDouble(ByVal ss As String, ByVal Moto As String, ByVal Kae As String, ByVal si As Integer) As String
        Dim ImotoLen, ikaeLen As Integer
        ImotoLen = Len(Moto)
        ikaeLen = Len(Kae)
        Do
            Dim i As Integer = InStr(si, ss, Moto)
            If i = 0 Then Exit Do
            ss = Left(ss, i - 1) & Kae & Right(ss, Len(ss) - ImotoLen - i + 1)
            si = i + ikaeLen - 1
        Loop Until Len(ss) < si
        TransFormDouble = ss
    End Function
    ''' <summary>
    ''' Makes each "(" be followed by "+", so "(2x" becomes "(+2x". Terms inside parentheses then
    ''' have the same shape as terms outside.
    ''' </summary>
    Function TransFormNum(ByVal ss As String) As String
        '        式内部で (記号+ となるように挿入する関数
        Dim i As Integer
        i = InStr(1, ss, "(")
        Do Until i = 0
            If Mid(ss, i + 1, 1) <> "+" Then
                ss = Left(ss, i) & "+" & Right(ss, Len(ss) - i)
            End If
            i = InStr(i + 1, ss, "(")
        Loop
        TransFormNum = ss
    End Function
    ''' <summary>
    ''' Inserts a coefficient of 1 before a letter that directly follows "+" or "+-": "+x" becomes
    ''' "+1x" and "+-y" becomes "+-1y".
    ''' </summary>
    Function TransFormStr(ByVal ss As String) As String
        '        文字式内部表現の誤りを修正する関数
        Dim i As Integer, Moli1 As String
        i = InStr(1, ss, "+")
        Do Until i = 0
            Moli1 = Mid(ss, i + 1, 1)
            If Char.IsLetter(Moli1) Then
                ss = Left(ss, i) & "1" & Right(ss, Len(ss) - i)
            End If
            If Moli1 = "-" And Char.IsLetter(Mid(ss, i + 2, 1)) Then
                ss = Left(ss, i + 1) & "1" & Right(ss, Len(ss) - i - 1)
            End If
            i = InStr(i + 1, ss, "+")
        Loop
        TransFormStr = ss
    End Function
    ''' <summary>
    ''' Walks the string from the right, cutting it at each "+" and passing each piece to InForm_Ko
    ''' so that the piece carries a denominator. Working from the right means rewriting a piece does
    ''' not shift the unprocessed text to its left.
    ''' </summary>
    Function TransDenomi(ByVal ss As String) As String
        Dim i, j As Integer, Kou As String
        Kou = ""
        i = Len(ss)
        Do
            j = i - 1
            Do
                Kou = Mid(ss, j, 1)
                If Kou = "+" Then Exit Do
                If Kou = ")" And Mid(ss, j + 1, 1) = "/" Then
                    i = j
                End If
                j = j - 1
            Loop Until j <= 1
            Kou = Mid(ss, j, i - j + 1)
            If Kou = "" Then Exit Do
            ss = Left(ss, j - 1) & InForm_Ko(Kou) & Right(ss, Len(ss) - i)
            i = j - 1
        Loop Until i < 1
        TransDenomi = ss
    End Function
    ''' <summary>
    ''' Without a slash, "/1" is inserted before the first ")", or else before the first "(", or
    ''' else appended: "+2x" becomes "+2x/1" and "+1(" becomes "+1/1(". When a non-digit follows the
    ''' slash, "1" is inserted: "/x" becomes "/1x".
    ''' </summary>
    Function InForm_Ko(ByVal Ko As String) As String
        Dim s As String
        s = Ko
        Dim j As Integer = InStr(1, s, "/")
        If j > 0 Then
            If Val(Mid(s, j + 1, 1)) = 0.0 Then
                s = Left(s, j) & "1" & Right(s, Len(s) - j)
            End If
        Else
            j = InStr(1, s, ")")
            If j = 0 Then
                j = InStr(1, s, "(")
            End If
            If j = 0 Then
                s = s & "/1"
            Else
                s = Left(s, j - 1) & "/1" & Right(s, Len(s) - j + 1)
            End If
        End If
        InForm_Ko = s
    End Function
    ''' <summary>
    ''' Where a fractional coefficient stands before a group that is itself divided, the group's
    ''' divisor is multiplied into the coefficient's denominator: "+2/3(+x/1)/5+y" becomes
    ''' "+2/15(+x/1)+y". The loop repeats while a pass changes the string, so it stops at the first
    ''' ")/" whose coefficient has no slash.
    ''' </summary>
    Function TransDoubleDenomi(ByVal ss As String) As String
        Dim i, j, k, Fukasa As Integer
        Dim Jyosu, PrevSs, Keisu, KeisuBunshi As String
        Dim NanaLE, SichiLE As Integer
        Dim Moji As String
        Do
            PrevSs = ss
            i = InStr(ss, ")/")
            If i <= 0 Then Exit Do

            '                分母の検知
            NanaLE = InStr(i + 2, ss, ")")
            SichiLE = InStr(i + 2, ss, "+")
            ' The divisor ends at the next ")" or "+", whichever comes first. When only one of
            ' them exists, the sum picks that one.
            If NanaLE = 0 Or SichiLE = 0 Then
                k = NanaLE + SichiLE
            Else
                k = Math.Min(NanaLE, SichiLE)
            End If
            Jyosu = Mid(ss, i + 2, k - i - 2)

            '                 分子の括弧の始まりの検知
            j = i - 1
            Fukasa = -1
            Do
                Moji = Mid(ss, j, 1)
                If Moji = ")" Then
                    Fukasa = Fukasa - 1
                ElseIf Moji = "(" Then
                    Fukasa = Fukasa + 1
                End If
                j = j - 1
            Loop Until Fukasa = 0
            NanaLE = j
            Do Until Mid(ss, NanaLE, 1) = "+"
                NanaLE = NanaLE - 1
                If NanaLE = 0 Then Exit Do
            Loop

            Keisu = Mid(ss, NanaLE, j - NanaLE + 1)
            '                分子が分数のときの処理
            SichiLE = InStr(Keisu, "/")
            If SichiLE > 0 Then
                KeisuBunshi = Left(Keisu, SichiLE)
                Dim KeisuBunbo As Integer = CInt(Val(Right(Keisu, Len(Keisu) - SichiLE)))
                Dim JyosuInt As Integer = CInt(Val(Jyosu))
                ss = Left(ss, NanaLE - 1) & KeisuBunshi &
                        Str(KeisuBunbo * JyosuInt) & Mid(ss, j + 1, i - j) &
                        Right(ss, Len(ss) - k + 1)
                ss = TransForm(ss, " ", "", 1)
            End If

        Loop Until ss = PrevSs
        TransDoubleDenomi = ss
    End Function
    ''' <summary>
    ''' Empty parentheses become "/1" when they follow a ")", so "(x)()" becomes "(x)/1"; otherwise
    ''' they become "0". A string that is only "()" becomes "0".
    ''' </summary>
    Function KakkoKakko(ByVal ss As String) As String
        Dim i As Integer = InStr(ss, "()")
        If ss = "()" Then
            ss = "0"
        Else
            Do While i <> 0
                If Mid(ss, i - 1, 1) = ")" Then
                    ss = Left(ss, i - 1) & "/1" & Right(ss, Len(ss) - i - 1)
                Else
                    ss = Left(ss, i - 1) & "0" & Right(ss, Len(ss) - i - 1)
                End If
                i = InStr(ss, "()")
            Loop
        End If
        KakkoKakko = ss
    End Function
    ''' <summary>
    ''' Distribution comes first, so Calk_DouruiKou sees a flat list of "+" terms.
    ''' </summary>
    Function Calk_Expression(ByVal ss As String) As String
        '        計算実行関数
        ss = Calk_Bunpai(ss)
        ss = Calk_DouruiKou(ss)
        Calk_Expression = ss
    End Function
    ''' <summary>
    ''' Repeatedly takes the first ")", walks back to its "(" and then further back to the "+" that
    ''' begins the coefficient, and replaces that span with Bunpai's expansion. The first ")" closes
    ''' the innermost group to its left, so nested groups expand from the inside out until no ")" is
    ''' left.
    ''' </summary>
    Function Calk_Bunpai(ByVal ss As String) As String
        Dim i, j As Integer
        i = 1
        Do Until InStr(i, ss, ")") = 0
            j = InStr(i, ss, ")")
            i = j
            Do
                i = i - 1
                If Mid(ss, i, 1) = "(" Then
                    Do
                        If Mid(ss, i, 1) = "+" Then GoTo ExitDO
                        i = i - 1
                    Loop
                End If
            Loop
ExitDO:
            ss = Left(ss, i - 1) & Bunpai(Mid(ss, i, j - i + 1)) & Right(ss, Len(ss) - j)
        Loop
        Calk_Bunpai = ss
    End Function
    ''' <summary>
    ''' Expands "+c/d(+t1+t2...)" by multiplying each inner term by the coefficient. The closing ")"
    ''' is turned into "+" so that every inner term, the last one included, ends at a "+". Example:
    ''' "+2/1(+3x/1+-4/1)" gives "+6x/1+-8/1".
    ''' </summary>
    Function Bunpai(ByVal ss As String) As String
        '        ( ～ )の分配法則による計算の実行
        'ss の冒頭は ( ～ )とする。
        Dim SN1, SC1, BN1, BC1 As String
        Dim SN2, SC2, BN2, BC2 As String
        Dim Kekka As String
        Dim mae, ushiro, Len_Gen As Integer
        SN1 = "" : SC1 = ""
        BN1 = "" : BC1 = ""
        SN2 = "" : SC2 = ""
        BN2 = "" : BC2 = ""

        If Right(ss, 1) = ")" Then
            ss = Left(ss, Len(ss) - 1) & "+"
        End If
        Kekka = ""
        Len_Gen = Len(ss)
        mae = InStr(1, ss, "(")
        Call Bunkatsu(Left(ss, mae - 1), _
            SN1, SC1, BN1, BC1)
        ' The coefficient loses its leading "+", so only a minus sign is carried into the
        ' products.
        SN1 = Right(SN1, Len(SN1) - 1)
        ' Skips the "(" and the "+" that TransFormNum placed after it.
        mae = mae + 2
        Do
            ushiro = InStr(mae, ss, "+")
            If ushiro = 0 Then Exit Do
            Bunkatsu(Mid(ss, mae, ushiro - mae), _
                    SN2, SC2, BN2, BC2)
            Call KeisuWarizan(SN1, BN1, SN2,
                 BN2, SN2, BN2)
            Call HensuWarizan(SC1, BC1, SC2,
                 BC2, SC2, BC2)
            Kekka = Kekka & "+" & SN2 & SC2 & "/" &
                BN2 & BC2
            mae = ushiro + 1
        Loop
        Kekka = TransForm(Kekka, " ", "", 1)
        Bunpai = Kekka
    End Function
    ''' <summary>
    ''' Multiplies the fractions MN/MBN and SN/SBN and reduces the product, moving any minus sign to
    ''' the numerator so the denominator is positive. Example: a product of 6/-4 reduces by 2 to
    ''' -3/2. A product beyond Integer range ends the program after a message box.
    ''' </summary>
    Sub KeisuWarizan(ByVal MN As String, ByVal MBN As String, ByVal SN As String,
            ByVal SBN As String, ByRef s As String, ByRef B As String)
        Dim Bunbo, Bunshi As Integer
        Dim Kouyaku As Long
        Try
            Bunshi = CInt(Val(MN) * Val(SN))
            Bunbo = CInt(Val(MBN) * Val(SBN))
        Catch
            MsgBox("数が大きすぎます。" & vbCrLf & "終了します。", MsgBoxStyle.OkOnly, "エラー報告")
            End
        End Try
        Kouyaku = GCM(Math.Abs(Bunshi), Math.Abs(Bunbo))
        If Bunbo < 0 Then
            Bunshi = CInt((-1 * Bunshi) / Kouyaku)
        Else
            Bunshi = CInt(Bunshi / Kouyaku)
        End If
        Bunbo = CInt(Math.Abs(Bunbo / Kouyaku))
        s = Str(Bunshi) : B = Str(Bunbo)
    End Sub
    ''' <summary>
    ''' Greatest common divisor by repeated subtraction. A zero on either side gives 1, so a later
    ''' division by the result does not divide by zero. Example: 12 and 18 pass through the pairs
    ''' (18,12), (12,6) and (6,6) and give 6.
    ''' </summary>
    Function GCM(ByVal d As Long, ByVal e As Long) As Long
        ' 最大数　Math_MaxSu = 2147483647
        Dim m, mn, tmp As Long
        Dim kotae As Long
        m = Math.Abs(d) : mn = Math.Abs(e)
        If m = 0 Or mn = 0 Then
            kotae = 1
        Else
            Do
                tmp = m
                m = mn
                If tmp < m Then mn = tmp : tmp = m : m = mn
                mn = tmp - m
            Loop Until tmp = m
            kotae = tmp
        End If
        GCM = kotae
    End Function
    ''' <summary>
    ''' Joins the letter parts of two fractions, then cancels each letter found in both numerator
    ''' and denominator: "xy" over "x" leaves "y" over "".
    ''' </summary>
    Sub HensuWarizan(ByVal MC As String, ByVal MBC As String, ByVal SC As String,
            ByVal SBC As String, ByRef s As String, ByRef B As String)
        Dim iash, iobo As Integer
        s = MC & SC : B = MBC & SBC
        iobo = Len(B)
        Do Until iobo < 1
            iash = Len(s)
            Do Until iash < 1
                If Mid(s, iash, 1) = Mid(B, iobo, 1) Then
                    s = Left(s, iash - 1) & Right(s, Len(s) - iash)
                    iash = Len(s)
                    B = Left(B, iobo - 1) & Right(B, Len(B) - iobo)
                    iobo = Len(B)
                    If iash = 0 Or iobo = 0 Then Exit Do
                Else
                    iash = iash - 1
                End If
            Loop
            iobo = iobo - 1
        Loop
    End Sub
    ''' <summary>
    ''' Splits a term "ax/by" at its last slash into numerator number SN and letters SC, and
    ''' denominator number BN and letters BC. Example: "+3x/2y" gives "+3", "x", "2" and "y".
    ''' Without a slash, the denominator is "+1" with no letters.
    ''' </summary>
    Sub Bunkatsu(ByVal ss As String, ByRef SN As String,
                  ByRef SC As String, ByRef BN As String, ByRef BC As String)
        '        文字部分と数学部分の分離（内部表現 : ax/b）
        Dim Idx As Integer
        Dim Lng As Integer
        Lng = Len(ss)
        Idx = Lng
        Do
            Idx = Idx - 1
            If Mid(ss, Idx, 1) = "/" Then
                Call KeisuHensu(Right(ss, Lng - Idx), BN, BC)
                Exit Do
            End If
        Loop Until Idx = 1
        If Idx = 1 Then
            BN = "+1" : BC = ""
        Else
            ss = Left(ss, Idx - 1)
        End If

        Call KeisuHensu(ss, SN, SC)
    End Sub
    ''' <summary>
    ''' The number is everything up to the last digit, and the letters are the rest, sorted: "-12yx"
    ''' gives "-12" and "xy".
    ''' </summary>
    Sub KeisuHensu(ByVal ss As String, ByRef n As String, ByRef C As String)
        '        文字部分と数学部分の分離（内部表現 : ax）
        Dim i, Count As Integer
        Count = Len(ss) : i = Count
        Do Until i = 0
            If IsNumeric(Mid(ss, i, 1)) Then Exit Do
            i = i - 1
        Loop
        n = Left(ss, i)
        C = MojiNarabiKae(Right(ss, Count - i))
    End Sub
    ''' <summary>
    ''' Bubble-sorts the characters by code, so "yx" and "xy" become the same letter part and are
    ''' added as like terms.
    ''' </summary>
    Function MojiNarabiKae(ByVal ss As String) As String
        Dim S, T As String
        Dim i, k As Integer
        Do
            k = 0
            For i = 1 To Len(ss) - 1
                S = Mid(ss, i, 1)
                T = Mid(ss, i + 1, 1)
                If Asc(S) > Asc(T) Then
                    ss = Left(ss, i - 1) & T & S & Right(ss, Len(ss) - i - 1)
                    k = k + 1
                End If
            Next
        Loop Until k = 0
        MojiNarabiKae = ss
    End Function
    ''' <summary>
    ''' Adds like terms. OldN keeps up to 100 distinct letter parts. Each row stores numerator
    ''' number, numerator letters, denominator number and denominator letters, and "Null" marks the
    ''' first free row. Each term is added to the row with the same letter parts, or else starts a
    ''' new row.
    ''' </summary>
    Function Calk_DouruiKou(ByVal ss As String) As String
        '        同類項の計算
        Dim PN As Integer, i, j As Integer
        Dim BN, BC, SN As String
        Dim SC As String
        Dim Bunshi, Bunbo, Kouyaku As Long
        Dim OldN(100, 4) As String
        SN = "" : SC = "" : BC = "" : BN = ""
        ' A trailing "+" ends the last term the same way as the others. Terms are read between
        ' consecutive "+" signs, starting at the first character, which Trans_InnerForm made a
        ' "+".
        ss = ss & "+"
        For i = 1 To 100
            OldN(i, 1) = "Null"
        Next
        i = 1
        Do
            j = InStr(i + 1, ss, "+")
            If j = 0 Then
                Exit Do
            End If
            Call Bunkatsu(Mid(ss, i + 1, j - i - 1), SN, SC, BN, BC)
            PN = 1
            Do
                If OldN(PN, 1) = "Null" Then
                    OldN(PN, 1) = SN : OldN(PN, 3) = BN
                    OldN(PN, 2) = SC : OldN(PN, 4) = BC
                    Exit Do
                End If
                If OldN(PN, 2) = SC And OldN(PN, 4) = BC Then
                    ' a/b + c/d is kept as (ad + cb)/bd and then reduced. Example: x/3 followed by
                    ' x/2 gives (1·3 + 2·1)/6 = 5/6.
                    Bunshi = CLng(Val(SN) * Val(OldN(PN, 3)) +
                            Val(BN) * Val(OldN(PN, 1)))
                    Bunbo = CLng(Val(BN) * Val(OldN(PN, 3)))
                    Kouyaku = GCM(Math.Abs(Bunshi), Math.Abs(Bunbo))
                    OldN(PN, 1) = TransForm(Str(Bunshi / Kouyaku), " ", "", 1)
                    OldN(PN, 3) = TransForm(Str(Bunbo / Kouyaku), " ", "", 1)
                    Exit Do
                End If
                PN = PN + 1
            Loop
            i = j
        Loop
        PN = 1 : ss = ""
        Do Until OldN(PN, 1) = "Null"
            ' Rows whose numerator cancelled to zero are left out. If every row is zero the string
            ' stays empty, and Trans_OuterForm later shows it as "0".
            If OldN(PN, 1) <> "0" Then
                ss = ss & "+" & OldN(PN, 1) & OldN(PN, 2) &
                    "/" & OldN(PN, 3) & OldN(PN, 4)
            End If
            PN = PN + 1
        Loop
        Calk_DouruiKou = ss
    End Function

    ''' <summary>
    ''' Converts inner terms back for display: "+-" becomes "-", a coefficient of 1 before a letter
    ''' is dropped, "/1" is removed, and a leading "+" is cut off. Example: "+5x/6+-1y/1" gives
    ''' "5x/6-y". An empty result is shown as "0".
    ''' </summary>
    Function Trans_OuterForm(ByVal ss As String) As String
        '        表示用表現への変換に関する関数
        Dim j As Integer
        Dim i, l As Integer
        Dim la As String
        l = 0 : la = ""
        ss = ss & "+"
        i = InStr(1, ss, "+")
        Do
            j = InStr(i + 1, ss, "+")
            If j = 0 Then Exit Do
            If j > 0 Then j = j - 1
            la = Mid(ss, i, j - i + 1)
            If Left(la, 2) = "+-" Then
                la = Right(la, Len(la) - 1)
            End If
            l = InStr(1, la, "/")
            ' The 1 is kept when a digit or a slash follows it, so "+12x" and "+1/2" stay as they
            ' are.
            If Mid(la, 2, 1) = "1" And Not Char.IsNumber(Mid(la, 3, 1)) And Mid(la, 3, 1) <> "/" Then
                la = Left(la, 1) & Right(la, Len(la) - 2)
            End If
            If Right(la, 2) = "/1" Then la = Left(la, Len(la) - 2)
            Trans_OuterForm = Trans_OuterForm & la
            i = j + 1
        Loop

        If Left(Trans_OuterForm, 1) = "+" Then Trans_OuterForm = Right(Trans_OuterForm, Len(Trans_OuterForm) - 1)
        If Trans_OuterForm = "" Then
            Trans_OuterForm = "0"
        End If
    End Function

    Sub MakeDispShiki(ByRef LeftExp As String, ByVal Relation As String, ByRef RightExp As String, ByVal Comm As String)
        '        再計算のための式の左辺，右辺指示による変換
        Dim Shousuu As String
        Shousuu = ""

        Select Case Left(Comm, 1)
            Case "+"
                Call KakkoRule1(Shousuu, "+", Comm)
                LeftExp = LeftExp & Comm
                RightExp = RightExp & Comm
            Case "-"
                Call KakkoRule1(Shousuu, "-", Comm)
                LeftExp = LeftExp & Comm
                RightExp = RightExp & Comm
            Case "*"
                Shousuu = Right(Comm, Len(Comm) - 1)
                Call KakkoRule2(LeftExp, "×", Shousuu)
                Call KakkoRule2(RightExp, "×", Shousuu)

            Case "/"
                Shousuu = Right(Comm, Len(Comm) - 1)
                Call KakkoRule2(LeftExp, "÷", Shousuu)
                Call KakkoRule2(RightExp, "÷", Shousuu)

            Case "M"
                Shousuu = IKOU(LeftExp, RightExp,
                    Right(Comm, Len(Comm) - 1))

            Case "I"
            Case "S"
        End Select
    End Sub
    ''' <summary>
    ''' Collapses doubled signs in Com in the order +-, --, ++, -+, so "--3" becomes "+3" and "+-3"
    ''' becomes "-3".
    ''' </summary>
    Sub KakkoRule1(ByRef Exp As String, ByVal Calk As String, ByRef Com As String)
        Call TransSign(Com, "+-", "-")
        Call TransSign(Com, "--", "+")
        Call TransSign(Com, "++", "+")
        Call TransSign(Com, "-+", "-")
        Exp = Exp & Calk & Com
    End Sub
    ''' <summary>
    ''' Replaces SerchC with ChangStr while scanning from the right end toward the start.
    ''' </summary>
    Sub TransSign(ByRef ss As String, ByVal SerchC As String, ByVal ChangStr As String)
        Dim i As Integer
        i = Len(ss)
        Do Until i = 0
            If Mid(ss, i, Len(SerchC)) = SerchC Then
                ss = Left(ss, i - 1) & ChangStr & Right(ss, Len(ss) - i - Len(SerchC) + 1)
            End If
            i = i - 1
        Loop
    End Sub
    Sub KakkoRule2(ByRef Exp As String, ByVal Calk As String, ByRef Com As String)
        If Left(Com, 1) = "-" Then
            Com = "(" & Com & ")"
        End If
        If Left(Exp, 1) = "-" Or InStr(2, Exp, "+") > 0 Or InStr(2, Exp, "-") > 0 Then
            Exp = "(" & Exp & ")" & Calk & Com
        Else
            Exp = "(" & Exp & ")" & Calk & Com
        End If
    End Sub
    ''' <summary>
    ''' Inner-form counterpart of MakeDispShiki. A subtracted term t is appended as "+(-t)". A
    ''' factor is written in front, as in "3(side)". A divisor becomes its reciprocal: "/3" gives
    ''' "1/3(side)" and "/-3" gives "-1/3(side)".
    ''' </summary>
    Sub MakeInnerShiki(ByRef LeftExp As String, ByVal Relation As String, ByRef RightExp As String, ByVal Comm As String)
        '        内部表現変換条件での変換
        Dim Shousuu As String
        Shousuu = ""
        Select Case Left(Comm, 1)
            Case "+"
                Call KakkoRule1(Shousuu, "+", Comm)
                LeftExp = LeftExp & Comm
                RightExp = RightExp & Comm
            Case "-"
                Call KakkoRule1(Shousuu, "-", Comm)
                Shousuu = "+(" & Comm & ")"
                LeftExp = LeftExp & Shousuu
                RightExp = RightExp & Shousuu
            Case "*"
                Shousuu = Right(Comm, Len(Comm) - 1)
                LeftExp = Shousuu & "(" & LeftExp & ")"
                RightExp = Shousuu & "(" & RightExp & ")"

            Case "/"
                Shousuu = Right(Comm, Len(Comm) - 1)
                If Left(Shousuu, 1) = "-" Then
                    Shousuu = "-1/" & Right(Shousuu, Len(Shousuu) - 1)
                ElseIf Left(Shousuu, 2) = "(-" Then
                    Shousuu = "-1/" & _
                              Mid(Shousuu, 3, Len(Shousuu) - 3)
                Else
                    Shousuu = "1/" & Shousuu
                End If
                LeftExp = Shousuu & "(" & LeftExp & ")"
                RightExp = Shousuu & "(" & RightExp & ")"

            Case "M"
                Shousuu = IKOU(LeftExp, RightExp,
                    Right(Comm, Len(Comm) - 1))

            Case "I"
            Case "S"
        End Select
    End Sub

    ''' <summary>
    ''' Moves Kou from the left side to the right; if the left side is unchanged, it tries from the
    ''' right side to the left. It returns False when neither side changed, and an emptied side
    ''' becomes "0". Example: 2x+3y = 7 with Kou "3y" gives 2x = 7-3y.
    ''' </summary>
    Function IKOU(ByRef LeftExp As String, ByRef RightExp As String, ByVal Kou As String) As Boolean
        Dim PrevExp As String
        PrevExp = LeftExp : IKOU = True
        SubIkou(LeftExp, RightExp, Kou)
        If LeftExp = PrevExp Then
            PrevExp = RightExp
            SubIkou(RightExp, LeftExp, Kou)
            If RightExp = PrevExp Then
                IKOU = False
            End If
        End If
        If RightExp = "" Then
            RightExp = "0"
        End If
        If LeftExp = "" Then
            LeftExp = "0"
        End If
    End Function
    ''' <summary>
    ''' A term given without a sign is taken as positive. At the very start of Exp1 it matches only
    ''' when it is positive and is followed by a sign or the end, so "3" does not match the start of
    ''' "3x"; otherwise the search goes on at later positions.
    ''' </summary>
    Sub SubIkou(ByRef Exp1 As String, ByRef Exp2 As String, ByVal Kou As String)
        '        式（式の項）の移項
        Dim KouFugo, KouNext As String
        KouFugo = Left(Kou, 1)
        If KouFugo = "+" Or KouFugo = "-" Then
            Kou = Right(Kou, Len(Kou) - 1) '移項の項の符号分離
        Else
            KouFugo = "+"
        End If

        Dim i As Integer = InStr(1, Exp1, Kou)
        Select Case i
            Case 0
            Case 1
                KouNext = Mid(Exp1, Len(Kou) + 1, 1)
                If KouNext = "+" Or KouNext = "-" Or KouNext = "" Then
                    If KouFugo = "+" Then  '最初の項の+符号の処理
                        Exp1 = Right(Exp1, Len(Exp1) - Len(Kou))
                        Exp2 = Exp2 & "-" & Kou
                    End If
                Else
                    i = InStr(i + 1, Exp1, Kou)
                    Call subSubIkou(i, Exp1, Exp2, Kou, KouFugo)
                End If
            Case Is > 1
                Call subSubIkou(i, Exp1, Exp2, Kou, KouFugo)
        End Select
    End Sub
    ''' <summary>
    ''' A match counts only when the character before it is the term's sign and the character after
    ''' it is a sign or the end. The sign and term are cut from Exp1 and appended to Exp2 with the
    ''' opposite sign. Example: Exp1 "2x-5", Kou "5" and Fugo "-" leave "2x" and append "+5".
    ''' </summary>
    Sub subSubIkou(ByRef i As Integer, ByRef Exp1 As String, ByRef Exp2 As String, ByVal Kou As String, ByVal Fugo As String)
        Dim Koumae, KouNext As String
        Koumae = ""
        Do While i <> 0
            KouNext = Mid(Exp1, i + Len(Kou), 1)
            If KouNext = "+" Or KouNext = "-" Or KouNext = "" Then
                If Mid(Exp1, i - 1, 1) = Fugo Then
                    If Fugo = "+" Then Koumae = "-"
                    If Fugo = "-" Then Koumae = "+"
                    Exp1 = Left(Exp1, i - 2) & Right(Exp1, Len(Exp1) - i - Len(Kou) + 1)
                    Exp2 = Exp2 & Koumae & Kou
                Else
                    Exp1 = Exp1
                    Exp2 = Exp2
                End If
                If KouNext = "" Then
                    Exit Do
                End If
            End If
            i = InStr(i + 1, Exp1, Kou)
        Loop
    End Sub
    ''' <summary>
    ''' Stores problem i's equations in slots 1 and 2 and prints them inside a brace drawn with "／",
    ''' "&lt;" and "＼". ShikiIchi pads the two left sides to a common width, and the two right sides
    ''' likewise, so the "=" signs line up. Numerator and denominator rows are printed only when
    ''' some side has a fraction.
    ''' </summary>
    Sub MondaiHyoji(ByVal i As Integer)
        Dim LeftExp1, RightExp1 As String
        Dim LeftSlash1, RightSlash1 As Integer

        Dim LeftExp2, RightExp2 As String
        Dim LeftSlash2, RightSlash2 As Integer


        LeftExp1 = ProblemExp(i, 1, 1) : RightExp1 = ProblemExp(i, 1, 2)

        Call HozonExp(1, LeftExp1, RightExp1,
            LeftExp1, RightExp1) 'Display()使用
        LeftExp2 = ProblemExp(i, 2, 1) : RightExp2 = ProblemExp(i, 2, 2)

        Call HozonExp(2, LeftExp2, RightExp2,
            LeftExp2, RightExp2) 'Display()使用
        Console.ForegroundColor = PromptColor
        Console.WriteLine(" 　〈 第 " & i & " 問 〉")
        Console.ForegroundColor = MojiColor
        Dim Shi_1 As String = "", Ka_1 As String = "", Bo_1 As String = ""
        Dim Shi_2 As String = "", Ka_2 As String = "", Bo_2 As String = ""
        LeftSlash1 = JointHenS(LeftExp1, Shi_1, Ka_1, Bo_1)
        Dim Shi_3 As String = "", Ka_3 As String = "", Bo_3 As String = ""
        Dim Shi_4 As String = "", Ka_4 As String = "", Bo_4 As String = ""
        RightSlash1 = JointHenS(RightExp1, Shi_3, Ka_3, Bo_3)
        LeftSlash2 = JointHenS(LeftExp2, Shi_2, Ka_2, Bo_2)
        RightSlash2 = JointHenS(RightExp2, Shi_4, Ka_4, Bo_4)
        ShikiIchi(Shi_1, Ka_1, Bo_1, Shi_2, Ka_2, Bo_2)
        ShikiIchi(Shi_3, Ka_3, Bo_3, Shi_4, Ka_4, Bo_4)

        Console.ForegroundColor = MojiColor
        If LeftSlash1 + RightSlash1 = 0 And LeftSlash2 + RightSlash2 = 0 Then

            Console.WriteLine("  ／　")
            Console.WriteLine("  | 　" & Ka_1 & " = " & Ka_3 & "   ・・・ [1]")
            Console.WriteLine("  <")
            Console.WriteLine("  | 　" & Ka_2 & " = " & Ka_4 & "   ・・・ [2]")
            Console.WriteLine("  ＼　")

        Else
            Console.WriteLine("  ／　" & Shi_1 & "   " & Shi_3)
            Console.WriteLine("  | 　" & Ka_1 & " = " & Ka_3 & "   ・・・ [1]")
            Console.WriteLine("  | 　" & Bo_1 & "   " & Bo_3)
            Console.WriteLine("  <")
            Console.WriteLine("  | 　" & Shi_2 & "   " & Shi_4)
            Console.WriteLine("  | 　" & Ka_2 & " = " & Ka_4 & "   ・・・ [2]")
            Console.WriteLine("  ＼　" & Bo_2 & "   " & Bo_4)
        End If
    End Sub
    ''' <summary>
    ''' Centres all six rows on the wider of the two main rows. Half the spare width, in full-width
    ''' spaces, goes before each row and the rest after.
    ''' </summary>
    Sub ShikiIchi(ByRef shi1 As String, ByRef ka1 As String, ByRef bo1 As String, ByRef shi2 As String, ByRef ka2 As String, ByRef bo2 As String)

        Dim KTLength, MaeShohen, UshiroShohen As Integer

        KTLength = ZENBytes(ka1)
        If KTLength < ZENBytes(ka2) Then
            KTLength = ZENBytes(ka2)
        End If
        Call Kazu_ofSpace(KTLength - ZENBytes(shi1),
                    MaeShohen, UshiroShohen)
        shi1 = PadSpace("　", MaeShohen) & shi1 & PadSpace("　", UshiroShohen)

        Call Kazu_ofSpace(KTLength - ZENBytes(ka1),
                    MaeShohen, UshiroShohen)
        ka1 = PadSpace("　", MaeShohen) & ka1 & PadSpace("　", UshiroShohen)

        Call Kazu_ofSpace(KTLength - ZENBytes(bo1),
                    MaeShohen, UshiroShohen)
        bo1 = PadSpace("　", MaeShohen) & bo1 & PadSpace("　", UshiroShohen)

        Call Kazu_ofSpace(KTLength - ZENBytes(shi2),
                    MaeShohen, UshiroShohen)
        shi2 = PadSpace("　", MaeShohen) & shi2 & PadSpace("　", UshiroShohen)

        Call Kazu_ofSpace(KTLength - ZENBytes(ka2),
                    MaeShohen, UshiroShohen)
        ka2 = PadSpace("　", MaeShohen) & ka2 & PadSpace("　", UshiroShohen)

        Call Kazu_ofSpace(KTLength - ZENBytes(bo2),
                    MaeShohen, UshiroShohen)
        bo2 = PadSpace("　", MaeShohen) & bo2 & PadSpace("　", UshiroShohen)

    End Sub
    ''' <summary>
    ''' Odd spare goes after: 5 splits into 2 before and 3 after.
    ''' </summary>
    Sub Kazu_ofSpace(ByVal cosu As Integer, ByRef mae As Integer, ByRef ushiro As Integer)
        '        前後の空白の数
        mae = Int(cosu / 2)
        ushiro = cosu - mae
    End Sub
    ''' <summary>
    ''' Reads one problem per line of a comma-delimited file. Field 1 is skipped. Fields 2 and 3 are
    ''' the equations "left=right", with spaces removed and an empty side stored as "0". The answer,
    ''' which itself contains commas, is rejoined from fields 4 to 6. A line that stops early or has
    ''' no "=" in an equation leaves the problem number unchanged, so the next line is stored in its
    ''' place.
    ''' </summary>
    Sub ReadProblem(ByVal FileName As String)
        Dim Cashing As String
        Dim ProblemHensuNo As Integer
        Dim ProblemNo, BunkiSW As Integer
        Dim hanbetu As String
        Dim KigouSW As Integer
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(FileName)

            MyReader.TextFieldType = FileIO.FieldType.Delimited

            MyReader.SetDelimiters(",")
            Dim CurrentRow As String()
            ProblemNo = 1
            While Not MyReader.EndOfData
                Try
                    CurrentRow = MyReader.ReadFields()
                    ' KigouSW counts the fields of the current line: 1 is the label, 2 and 3 the
                    ' equations, 4 to 6 the answer pieces.
                    KigouSW = 1
                    For Each CurrentField As String In CurrentRow
                        CurrentField = TransForm(CurrentField, " ", "", 1)
                        Select Case KigouSW
                            Case 1      'first time
                                KigouSW = 2
                            Case 2      ' じょうけん
                                ProblemHensuNo = 1
                                BunkiSW = InStr(CurrentField, "=", CompareMethod.Binary)
                                If BunkiSW > 0 Then
                                    ProblemExp(ProblemNo, ProblemHensuNo, 1) = _
                                        Left(CurrentField, BunkiSW - 1)
                                    If ProblemExp(ProblemNo, ProblemHensuNo, 1) = "" Then
                                        ProblemExp(ProblemNo, ProblemHensuNo, 1) = "0"
                                    End If
                                    ProblemExp(ProblemNo, ProblemHensuNo, 2) = _
                                        Right(CurrentField, Len(CurrentField) - BunkiSW)
                                    If ProblemExp(ProblemNo, ProblemHensuNo, 2) = "" Then
                                        ProblemExp(ProblemNo, ProblemHensuNo, 2) = "0"
                                    End If

                                    KigouSW = 3
                                    ProblemHensuNo = 2
                                Else
                                    GoTo ExitLoop
                                End If
                            Case 3      ' じょうけん
                                BunkiSW = InStr(CurrentField, "=", CompareMethod.Binary)
                                If BunkiSW > 0 Then
                                    ProblemExp(ProblemNo, ProblemHensuNo, 1) = _
                                        Left(CurrentField, BunkiSW - 1)
                                    If ProblemExp(ProblemNo, ProblemHensuNo, 1) = "" Then
                                        ProblemExp(ProblemNo, ProblemHensuNo, 1) = "0"
                                    End If
                                    ProblemExp(ProblemNo, ProblemHensuNo, 2) = _
                                        Right(CurrentField, Len(CurrentField) - BunkiSW)
                                    If ProblemExp(ProblemNo, ProblemHensuNo, 2) = "" Then
                                        ProblemExp(ProblemNo, ProblemHensuNo, 2) = "0"
                                    End If

                                    KigouSW = 4
                                Else
                                    GoTo ExitLoop
                                End If
                            Case 4
                                ' An answer "(x, y)=(2, 1)" arrives as "(x", "y)=(2" and "1)".
                                ' Fields 4 to 6 join them back as "(x,y)=(2,1)".
                                Answer(ProblemNo) = CurrentField
                                Cashing = Answer(ProblemNo)
                                KigouSW = 5
                            Case 5
                                Answer(ProblemNo) = Answer(ProblemNo) & "," & CurrentField
                                hanbetu = Right(Answer(ProblemNo), 1)
                                ' An answer ending in T or N marks the system as 不定 or 不能. It is
                                ' stored as that capital letter, and the problem ends after field
                                ' 5.
                                If hanbetu = "T" Or hanbetu = "t" Or hanbetu = "N" Or hanbetu = "n" Then
                                    Answer(ProblemNo) = UCase(hanbetu)
                                    KigouSW = 1
                                    ProblemNo = ProblemNo + 1
                                    If ProblemNo <= ProbKazu Then
                                        Exit Select
                                    Else
                                        GoTo ExitWhile
                                    End If
                                Else
                                    KigouSW = 6
                                End If
                            Case 6
                                Answer(ProblemNo) = Answer(ProblemNo) & "," & CurrentField
                                Cashing = Answer(ProblemNo)
                                KigouSW = 1
                                ProblemNo = ProblemNo + 1
                                ' Reading stops once ProbKazu problems are stored. Leaving the
                                ' Using block by GoTo still disposes the reader.
                                If ProblemNo > ProbKazu Then
                                    GoTo ExitWhile
                                End If
                        End Select

                    Next
ExitLoop:
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    ' A malformed line is reported and skipped. No field of it was read, so the
                    ' problem number stays the same.
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try
            End While
        End Using

        '       問題数の取得
ExitWhile:
        ' ProblemNo is one past the last complete problem.
        ProblemMaxNum = ProblemNo - 1

    End Sub
    ''' <summary>
    ''' Maps Japanese command words to the inner vocabulary by plain substring replacement. The
    ''' order matters: longer phrases are replaced before their shorter parts, such as "解である" and
    ''' "解です" before "解", and "を計算する" before "計算". Otherwise a leftover fragment such as "です" would
    ''' stay in the command.
    ''' </summary>
    Function MakeInnerOrder1(ByVal Command As String) As String
        Command = TransForm(Command, "一覧", "list", 1)
        Command = TransForm(Command, "いちらん", "list", 1)
        Command = TransForm(Command, "終り", "exit", 1)
        Command = TransForm(Command, "おわり", "exit", 1)
        Command = TransForm(Command, "助さん", "sukesan", 1)
        Command = TransForm(Command, "すけさん", "sukesan", 1)
        Command = TransForm(Command, "かくさん", "kakusan", 1)
        Command = TransForm(Command, "説明", "help", 1)
        Command = TransForm(Command, "せつめい", "help", 1)
        Command = TransForm(Command, "倍", "に*", 1) : Command = TransForm(Command, "ばい", "に*", 1)
        ' The equation word after a bracket is dropped, so "[2]式" and "[2]しき" both read "[2]".
        Command = TransForm(Command, "]式", "]", 1) : Command = TransForm(Command, "]しき", "]", 1)
        Command = TransForm(Command, "移項", "M", 1)
        Command = TransForm(Command, "代入", "I", 1)
        Command = TransForm(Command, "解である", "S", 1)
        Command = TransForm(Command, "解です", "S", 1)
        Command = TransForm(Command, "解", "S", 1)
        Command = TransForm(Command, "を計算する", "C", 1)
        Command = TransForm(Command, "を計算", "C", 1)
        Command = TransForm(Command, "計算する", "C", 1)
        Command = TransForm(Command, "計算", "C", 1)
        Command = TransForm(Command, "×", "*", 1) : Command = TransForm(Command, "÷", "/", 1)
        Command = TransForm(Command, "｡", "", 1) : Command = TransForm(Command, ",", "", 1) : Command = TransForm(Command, " ", "", 1)
        Command = TransForm(Command, "､", "", 1) : Command = TransForm(Command, ".", "", 1)
        Command = TransForm(Command, "｢", "[", 1) : Command = TransForm(Command, "｣", "]", 1)
        Command = TransForm(Command, "の両辺", "", 1)
        Command = TransForm(Command, "きざんする", "", 1)
        Command = TransForm(Command, "しざんする", "", 1)
        Command = TransForm(Command, "りざんする", "", 1)
        Command = TransForm(Command, "き算する", "", 1)
        Command = TransForm(Command, "さんする", "", 1)
        Command = TransForm(Command, "ざんする", "", 1)
        Command = TransForm(Command, "し算する", "", 1)
        Command = TransForm(Command, "り算する", "", 1)
        Command = TransForm(Command, "算する", "", 1)
        Command = TransForm(Command, "える", "", 1)
        Command = TransForm(Command, "じる", "", 1)
        Command = TransForm(Command, "する", "", 1)
        Command = TransForm(Command, "ずる", "", 1)
        ' With the verb endings gone, the first kana left of each verb is turned into its operator
        ' further down: "たす" → "た" → "+", "ひく" → "ひ" → "-". "くわえる" is taken before its
        ' "く" goes.
        Command = TransForm(Command, "くわ", "+", 1)
        Command = TransForm(Command, "く", "", 1)
        Command = TransForm(Command, "す", "", 1)
        Command = TransForm(Command, "る", "", 1)

        Command = TransForm(Command, "掛け", "*", 1)
        Command = TransForm(Command, "げん", "-", 1)
        Command = TransForm(Command, "じょう", "*", 1)
        Command = TransForm(Command, "かけ", "*", 1) : Command = TransForm(Command, "じょ", "/", 1)

        ' "から" is shortened to "ら" before "か" becomes "+", so the particle of a subtraction
        ' survives for MakeInnerOrder2.
        Command = TransForm(Command, "から", "ら", 1)
        Command = TransForm(Command, "足", "+", 1) : Command = TransForm(Command, "加", "+", 1)
        Command = TransForm(Command, "か", "+", 1) : Command = TransForm(Command, "た", "+", 1)
        Command = TransForm(Command, "減", "-", 1) : Command = TransForm(Command, "引", "-", 1)
        Command = TransForm(Command, "ひ", "-", 1)
        Command = TransForm(Command, "掛", "*", 1) : Command = TransForm(Command, "乗", "*", 1)
        Command = TransForm(Command, "割", "/", 1) : Command = TransForm(Command, "除", "/", 1) : Command = TransForm(Command, "わ", "/", 1)
        Command = TransForm(Command, "へ", "に", 1)
        Return Command
    End Function

    ''' <summary>
    ''' The last character, which is the operator the verb was turned into, selects the pair of
    ''' particles that mark the operand. TransForm2 then rebuilds the command around them. Example:
    ''' "[1]ら3を-" becomes "[1]-3".
    ''' </summary>
    Function MakeInnerOrder2(ByVal Command As String) As String
        Dim inoShishiKigou As String

        inoShishiKigou = Right(Command, 1)
        If inoShishiKigou = "+" Then
            Command = TransForm2(Command, "と", "を")
            Command = TransForm2(Command, "に", "を")
        ElseIf inoShishiKigou = "-" Then
            Command = TransForm2(Command, "ら", "を")
        ElseIf inoShishiKigou = "*" Then
            Command = TransForm2(Command, "と", "を")
            Command = TransForm2(Command, "に", "を")
            Command = TransForm2(Command, "を", "倍")
            Command = TransForm2(Command, "を", "ばい")
        ElseIf inoShishiKigou = "/" Then
            Command = TransForm2(Command, "を", "で")
        ElseIf inoShishiKigou = "I" Then
            Command = TransForm2(Command, "に", "を")
        ElseIf inoShishiKigou = "M" Then
            Command = TransForm2(Command, "の", "を")
        ElseIf inoShishiKigou = "C" Then
            Command = TransForm(Command, "を", "", 1)
        ElseIf inoShishiKigou = "S" Then
            Command = TransForm2(Command, "と", "が")
            Command = TransForm2(Command, "と", "で")
        End If

        Return Command
    End Function

    ''' <summary>
    ''' True when characters other than digits, lowercase Latin letters, + - * / and brackets
    ''' remain. "3x" leaves nothing and gives False, while "3x?" leaves "?" and gives True.
    ''' </summary>
    Function CheckOperator(ByVal ss As String) As Boolean
        ss = StrConv(ss, VbStrConv.Lowercase + VbStrConv.Narrow)
        Call CheckOperatorNum(ss)
        Call CheckOperatorAlpha(ss)
        Call CheckOperatorChar(ss)
        If ss = "" Then
            CheckOperator = False
        Else
            CheckOperator = True
        End If
    End Function
    Sub CheckOperatorNum(ByRef ss As String)
        ss = TransForm(ss, "0", "", 1)
        ss = TransForm(ss, "1", "", 1)
        ss = TransForm(ss, "2", "", 1)
        ss = TransForm(ss, "3", "", 1)
        ss = TransForm(ss, "4", "", 1)
        ss = TransForm(ss, "5", "", 1)
        ss = TransForm(ss, "6", "", 1)
        ss = TransForm(ss, "7", "", 1)
        ss = TransForm(ss, "8", "", 1)
        ss = TransForm(ss, "9", "", 1)
    End Sub
    Sub CheckOperatorAlpha(ByRef ss As String)
        ss = TransForm(ss, "a", "", 1)
        ss = TransForm(ss, "b", "", 1)
        ss = TransForm(ss, "c", "", 1)
        ss = TransForm(ss, "d", "", 1)
        ss = TransForm(ss, "e", "", 1)
        ss = TransForm(ss, "f", "", 1)
        ss = TransForm(ss, "g", "", 1)
        ss = TransForm(ss, "h", "", 1)
        ss = TransForm(ss, "i", "", 1)
        ss = TransForm(ss, "j", "", 1)
        ss = TransForm(ss, "k", "", 1)
        ss = TransForm(ss, "l", "", 1)
        ss = TransForm(ss, "m", "", 1)
        ss = TransForm(ss, "n", "", 1)
        ss = TransForm(ss, "o", "", 1)
        ss = TransForm(ss, "p", "", 1)
        ss = TransForm(ss, "q", "", 1)
        ss = TransForm(ss, "r", "", 1)
        ss = TransForm(ss, "s", "", 1)
        ss = TransForm(ss, "t", "", 1)
        ss = TransForm(ss, "u", "", 1)
        ss = TransForm(ss, "v", "", 1)
        ss = TransForm(ss, "w", "", 1)
        ss = TransForm(ss, "x", "", 1)
        ss = TransForm(ss, "y", "", 1)
        ss = TransForm(ss, "z", "", 1)
    End Sub
    Sub CheckOperatorChar(ByRef ss As String)
        ss = TransForm(ss, "+", "", 1)
        ss = TransForm(ss, "-", "", 1)
        ss = TransForm(ss, "*", "", 1)
        ss = TransForm(ss, "/", "", 1)
        ss = TransForm(ss, "(", "", 1)
        ss = TransForm(ss, ")", "", 1)
        ss = TransForm(ss, "/", "", 1)
        ss = TransForm(ss, "[", "", 1)
        ss = TransForm(ss, "]", "", 1)
    End Sub

    ''' <summary>
    ''' Splits "[n]rest" into the equation number and the instruction, and upper-cases the
    ''' instruction's first character. Example: "[12]+3x" gives 12 and "+3x". A command that does
    ''' not start with "[" gets number 0, and without any "]" the whole command becomes the
    ''' instruction.
    ''' </summary>
    Sub BunriCommand(ByVal Command As String, ByRef ShikiNoFront As Integer, _
            ByRef Comm As String)
        Dim i As Integer
        i = InStr(2, Command, "]")
        If i = 0 Then
            ShikiNoFront = 0
        ElseIf Left(Command, 1) = "[" Then
            ShikiNoFront = Val(Mid(Command, 2, i - 2))
        Else
            ShikiNoFront = 0
        End If
        Comm = Right(Command, Len(Command) - i)
        If Len(Comm) > 0 Then
            Comm = StrConv(Left(Comm, 1), VbStrConv.Uppercase) & _
                  Right(Comm, Len(Comm) - 1)
        End If
    End Sub
    ''' <summary>
    ''' Replaces each Moto with Kae from position i onward, resuming after each inserted Kae, so a
    ''' replacement that contains Moto is not scanned again. Example: "a-b" with "-" to "+-" gives
    ''' "a+-b".
    ''' </summary>
    Function TransForm(ByVal ss As String, ByVal Moto As String, ByVal Kae As String, ByVal i As Integer) As String
        '        ss 文字列中のMoto文字は Kae文字に変換
        Dim ImotoLen, ikaeLen As Integer
        ImotoLen = Len(Moto)
        ikaeLen = Len(Kae)
        Do
            Dim CH As Integer = InStr(i, ss, Moto)
            If CH = 0 Then Exit Do
            ss = Left(ss, CH - 1) & Kae & Right(ss, Len(ss) - ImotoLen - CH + 1)
            i = CH + ikaeLen
        Loop Until Len(ss) < i
        TransForm = ss
    End Function
    ''' <summary>
    ''' The result is Kugi1, then the command's last character, then Kugi2. When JoshiMae comes
    ''' first, Kugi1 is the text before it and Kugi2 the text between the two particles; otherwise
    ''' the between text comes first. Example: "[1]に3を+" with "に" and "を" gives "[1]+3". If either
    ''' particle is missing, the command is returned unchanged.
    ''' </summary>
    Function TransForm2(ByVal Command As String, ByVal JoshiMae As String, _
            ByVal JoshiUshiro As String) As String
        Dim i, j As Integer
        Dim Kugi1, Kugi2 As String
        i = InStr(Command, JoshiMae)
        j = InStr(Command, JoshiUshiro)
        If i = 0 Or j = 0 Then
            TransForm2 = Command
            Exit Function
        End If
        If i < j Then
            Kugi1 = Left(Command, i - 1)
            Kugi2 = Mid(Command, i + 1, j - i - 1)
        Else
            Kugi2 = Left(Command, j - 1)
            Kugi1 = Mid(Command, j + 1, i - j - 1)
        End If
        TransForm2 = Kugi1 & Right(Command, 1) & Kugi2
    End Function


    ''' <summary>
    ''' Checks all four sides of a problem. Each call is made before its And is evaluated, so every
    ''' side is checked and every faulty side is reported.
    ''' </summary>
    Function SyutudaiTest(ByVal MondaiNo As Integer) As Boolean
        Dim SwSyu As Boolean
        SwSyu = SubSyutudaiTest(ProblemExp(MondaiNo, 1, 1))
        SwSyu = SubSyutudaiTest(ProblemExp(MondaiNo, 1, 2)) And SwSyu
        SwSyu = SubSyutudaiTest(ProblemExp(MondaiNo, 2, 1)) And SwSyu
        SwSyu = SubSyutudaiTest(ProblemExp(MondaiNo, 2, 2)) And SwSyu
        SyutudaiTest = SwSyu
    End Function

    ''' <summary>
    ''' Refuses unbalanced parentheses, unbalanced square brackets and the sequence "])/". Each
    ''' failure clears the console first, so when several checks fail only the last message stays on
    ''' screen.
    ''' </summary>
    Function SubSyutudaiTest(ByVal Exp As String) As Boolean
        SubSyutudaiTest = True
        If Exp <> "" And Not JigenKensaMaru(Exp) Then

            Console.Clear()
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write("   " & Exp)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" : 式の丸括弧 ( ) をチェックしてください。")
            SubSyutudaiTest = False
        End If
        If Exp <> "" And Not JigenKensaKaku(Exp) Then

            Console.Clear()
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write("   " & Exp)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" : 式のの角括弧 [ ] をチェックしてください。")
            SubSyutudaiTest = False
        End If
        If Exp <> "" And InStr(Exp, "])/") > 0 Then
            Console.Clear()
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write("   " & Exp)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" : 角括弧と丸括弧の順をチェックしてください。")
            SubSyutudaiTest = False
        End If
    End Function
    ''' <summary>
    ''' Prints equation i with its label: on three rows when either side contains a fraction slash,
    ''' otherwise on one row.
    ''' </summary>
    Sub ShikiHyoji(ByVal i As Integer, ByVal LeftExp As String, ByVal RightExp As String)
        Dim Shi_1 As String = "", Ka_1 As String = "", Bo_1 As String = ""
        Dim LeftSlash, RightSlash As Integer
        Dim Shi_2 As String = "", Ka_2 As String = "", Bo_2 As String = ""
        LeftSlash = JointHenS(LeftExp, Shi_1, Ka_1, Bo_1)

        RightSlash = JointHenS(RightExp, Shi_2, Ka_2, Bo_2)
        Console.ForegroundColor = MojiColor
        Console.WriteLine()
        If LeftSlash + RightSlash > 0 Then
            Console.WriteLine("　" & Shi_1 & "   " & Shi_2)
            Console.WriteLine("　" & Ka_1 & " = " & Ka_2 & "   ・・・ [" & i & "]")
            Console.WriteLine("　" & Bo_1 & "   " & Bo_2)
        Else
            Console.WriteLine("　" & Ka_1 & " = " & Ka_2 & "   ・・・ [" & i & "]")
        End If
    End Sub
    ''' <summary>
    ''' Builds the numerator, main and denominator rows for one side, and returns 1 when the side
    ''' contains a slash, else 0. A side containing × or ÷ is split at that sign, and ÷ wins when
    ''' both appear. The part before the sign loses its first and last characters and is redrawn as
    ''' "( … )", and the part after the sign follows it. Afterwards "ｘ" becomes "χ" and full-width
    ''' parentheses become half-width ones with a space inside.
    ''' </summary>
    Function JointHenS(ByVal Exp As String, ByRef Shi As String,
                    ByRef Ka As String, ByRef Bo As String) As Integer
        Dim TokSigou As String
        TokSigou = ""
        Exp = StrConv(Exp, VbStrConv.Lowercase + VbStrConv.Wide)
        If InStr(Exp, "／") > 0 Then
            JointHenS = 1
        Else
            JointHenS = 0
        End If
        If InStr(Exp, "×") > 0 Then
            TokSigou = "×"
        End If
        If InStr(Exp, "÷") > 0 Then
            TokSigou = "÷"
        End If
        If TokSigou = "" Then              '特殊記号なし
            Call BunsuShikiTukuri(Exp, Shi, Ka, Bo)
        Else
            Dim ShiE, kaE, Bo1, bo2 As String
            ShiE = "" : kaE = "" : Bo1 = "" : bo2 = ""
            bo2 = Right(Exp, Len(Exp) - InStr(Exp, TokSigou))
            Call BunsuShikiTukuri(bo2, ShiE, kaE, Bo1)
            Exp = Left(Exp, InStr(Exp, TokSigou) - 1)
            Exp = Mid(Exp, 2, Len(Exp) - 2)
            Call BunsuShikiTukuri(Exp, Shi, Ka, Bo)
            Shi = "　" & Shi
            Ka = "( " & Ka & " )"
            Bo = "　" & Bo

            Shi = Shi & PadSpace("　", ZENBytes(Ka) - ZENBytes(Shi))
            Bo = Bo & PadSpace("　", ZENBytes(Ka) - ZENBytes(Bo))

            Shi = Shi & "　" & ShiE
            Ka = Ka & TokSigou & kaE
            Bo = Bo & "　" & Bo1

        End If
        ' The padding uses ZENBytes, which counts half-width brackets and spaces as half a column,
        ' to keep the numerator and denominator rows level with the main row.
        Shi = Shi & PadSpace("　", ZENBytes(Ka) - ZENBytes(Shi))
        Bo = Bo & PadSpace("　", ZENBytes(Ka) - ZENBytes(Bo))

        Call MojiHenkan("ｘ", "χ", Shi, Ka, Bo)
        Call MojiHenkan("（", "( ", Shi, Ka, Bo)
        Call MojiHenkan("）", " )", Shi, Ka, Bo)
    End Function
    Sub MojiHenkan(ByVal Ato As String, ByVal toB As String,
        ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        Shi = TransForm(Shi, Ato, toB, 1)
        Ka = TransForm(Ka, Ato, toB, 1)
        Bo = TransForm(Bo, Ato, toB, 1)
    End Sub
    ''' <summary>
    ''' Lays out a full-width expression term by term onto the Shi, Ka and Bo rows. KouIchiJohoZen
    ''' cuts off the next term, with a leading sign becoming a piece of its own, and IchiJoHoZen and
    ''' KawatoriZen locate the term's top-level slash and outer brackets. The first shape that
    ''' matches is drawn with PartsBunsu; some shapes are rewritten and drawn by recursion. A term
    ''' that matches no shape is printed with a warning. MainExp is used up in the process.
    ''' </summary>
    Function BunsuShikiTukuri(ByRef MainExp As String, ByRef Shi As String,
                ByRef Ka As String, ByRef Bo As String)
        Dim NewExp, ChS, ChB As String
        Dim KinouKakko_mae As Integer
        Dim iMkc, islash, iUbc, ipm, iMmc, iUmc As Integer
        Dim s_ushi, s_mae As Integer
        BunsuShikiTukuri = 1
        Do Until MainExp = ""

            Call KouIchiJohoZen(MainExp, s_mae, s_ushi)   '項の符号の有無と項の終わりの位置
            If s_mae = 0 Then        ' 項の先頭に符号がない
                NewExp = Left(MainExp, s_ushi)
                MainExp = Right(MainExp, Len(MainExp) - s_ushi)
            Else                                ' 項の先頭が符号
                NewExp = Left(MainExp, s_mae)
                MainExp = Right(MainExp, Len(MainExp) - 1)
            End If

            '   分数の有無をチェック
            If InStr(NewExp, "／", CompareMethod.Binary) = 0 Then
                If DispCalkRoadHyoji Then Console.WriteLine("<<1>> " & NewExp)
                Call PartsBunsu(NewExp, Shi, Ka, Bo) : NewExp = ""
                BunsuShikiTukuri = 0
            End If

            '    掛け算の算式内分数(４＊(χ+2)/3)で該当するものが有れば順番に作成
            Call IchiJoHoZen(NewExp, islash, iMkc, iUbc, ipm)
            Call KawatoriZen(NewExp, iMmc, iUmc)
            If NewExp <> "" And islash > 0 And iMmc = iUmc And _
                iMkc = iUbc Then
                If DispCalkRoadHyoji Then Console.WriteLine("<<2>> " & NewExp)
                NewExp = TransForm(NewExp, "［", "", 1)
                NewExp = TransForm(NewExp, "］", "", 1)
                Call IchiJoHoZen(NewExp, islash, iMkc, iUbc, ipm)
                Call PartsBunsu(Left(NewExp, islash - 1), _
                Right(NewExp, Len(NewExp) - islash), Shi, Ka, Bo)
                NewExp = ""
            End If
            '    掛け算内分数 [(χ+2)] * (χ+λ)/S 該当するものに順番に作成
            If 0 < iMmc And iUmc + 1 = islash And iMkc = iUbc Then
                If DispCalkRoadHyoji Then Console.WriteLine("<<2>>-<<3>> " & NewExp)
                NewExp = Left(NewExp, iMmc - 1) & "［（" & _
                    Mid(NewExp, iMmc + 1, iUmc - iMmc - 1) & "）］" & _
                    Right(NewExp, Len(NewExp) - iUmc)
                Call IchiJoHoZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), islash, iMkc, iUbc, ipm)
                Call KawatoriZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), iMmc, iUmc)
            End If
            '    内分数 [(χ+2)] * (χ+λ)/S 該当するものに順番に作成
            If NewExp <> "" And islash > 0 And 0 < iMkc And _
                iMkc < iMmc And iUmc < iUbc And iUbc + 1 = islash Then
                If DispCalkRoadHyoji Then Console.WriteLine("<<3>> " & NewExp)
                NewExp = TransForm(NewExp, "［", "", 1)
                NewExp = TransForm(NewExp, "］", "", 1)
                Call IchiJoHoZen(NewExp, islash, iMkc, iUbc, ipm)
                Call PartsBunsu(Left(NewExp, islash - 1), _
                Right(NewExp, Len(NewExp) - islash), Shi, Ka, Bo)
                NewExp = ""
            End If

            '   分数の場合の処理
            If NewExp <> "" And islash > 0 And iMmc = iUmc And 0 < iMkc And _
                iUbc + 1 = islash Then
                ' A coefficient in front of the square bracket is moved inside, turning
                ' "a[bx+cy]/d" into "[a(bx+cy)]/d", so the whole product becomes the numerator.
                If iMkc > 1 Then
                    If DispCalkRoadInner Then Console.WriteLine("((5)) a[bx+cy]/d:" & NewExp)
                    NewExp = "［" & Left(NewExp, iMkc - 1) & "（" & _
                        Mid(NewExp, iMkc + 1, iUbc - iMkc - 1) & "）］" & _
                        Right(NewExp, Len(NewExp) - iUbc)
                End If
                If DispCalkRoadHyoji Then Console.WriteLine("<<4>> " & NewExp)
                Call IchiJoHoZen(NewExp, islash, iMkc, iUbc, ipm)
                Call KawatoriZen(NewExp, iMmc, iUmc)
                ChS = Mid(NewExp, 2, iUbc - 2)
                ChS = TransForm(ChS, "［", "（", 1)
                ChS = TransForm(ChS, "］", "）", 1)
                Call PartsBunsu(ChS, _
                        Right(NewExp, Len(NewExp) - islash), Shi, Ka, Bo)
                NewExp = ""
            End If

            '   かっこの外に文字がある場合
            If NewExp <> "" And islash > 0 And iMmc = iUmc And _
                0 < iMkc And iMkc < iUbc And iUbc + 1 < islash Then
                ' Letters between the closing square bracket and the slash are drawn after the
                ' fraction, on the main row.
                If DispCalkRoadHyoji Then Console.WriteLine("<<5>> " & NewExp)
                Call PartsBunsu(Mid(NewExp, iMkc + 1, iUbc - iMkc - 1), _
                    Right(NewExp, Len(NewExp) - islash), Shi, Ka, Bo)
                Call PartsBunsu(Mid(NewExp, iUbc + 1, islash - iUbc - 1), _
                            Shi, Ka, Bo)
                NewExp = ""
            End If


            '   文字が単独の場合
            If NewExp <> "" And (iMkc <> 1 And iUbc <> _
                Len(NewExp)) Then
                ' Two groups side by side, "）（": the first group is laid out and then the rest,
                ' each by recursion.
                KinouKakko_mae = InStr(NewExp, "）（")

                If iUmc = KinouKakko_mae Then           ' "）（"の"）"と一致するかを確認    
                    If DispCalkRoadHyoji Then Console.WriteLine("<<7>> " & NewExp)
                    ChS = Left(NewExp, KinouKakko_mae)
                    If Left(ChS, 1) = "（" Then
                        ChS = Mid(ChS, 2, Len(ChS) - 2)
                    End If
                    iUmc = iUmc - 2
                    NewExp = Right(NewExp, Len(NewExp) - KinouKakko_mae)
                    Call BunsuShikiTukuri(ChS, Shi, Ka, Bo)
                    BunsuShikiTukuri = BunsuShikiTukuri(NewExp, Shi, Ka, Bo)
                    NewExp = ""
                End If
                If 0 < iMmc And iUmc = Len(NewExp) Then
                    '   上記 "（"がない場合の処理
                    If DispCalkRoadHyoji Then Console.WriteLine("<<8>> " & NewExp)
                    ChS = Left(NewExp, iMmc)
                    Call PartsBunsu(ChS, Shi, Ka, Bo)
                    ChB = Right(NewExp, Len(NewExp) - iUmc + 1)
                    NewExp = Mid(NewExp, iMmc + 1, iUmc - iMmc - 1)
                    BunsuShikiTukuri = BunsuShikiTukuri(NewExp, Shi, Ka, Bo)
                    Call PartsBunsu(ChB, Shi, Ka, Bo)
                    NewExp = ""
                End If
                If 1 = iMkc And iUbc + 1 = iMmc And iUmc + 1 = islash Then
                    If DispCalkRoadHyoji Then Console.WriteLine("<<9>> " & NewExp)
                    NewExp = "［" & Mid(NewExp, iMkc + 1, iUbc - iMkc - 1) & _
                        Mid(NewExp, iMmc, iUmc - iMmc + 1) & "］" & _
                        Right(NewExp, Len(NewExp) - iUmc)
                    Call BunsuShikiTukuri(NewExp, Shi, Ka, Bo)
                    NewExp = ""
                End If
            End If

            ' A term that no case consumed is shown with a request to check the expression.
            If NewExp <> "" Then
                Console.ForegroundColor = AttentColor
                Console.Write(" " & StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Narrow) & " ")
                Console.ForegroundColor = ConsoleColor.Magenta
                Console.WriteLine("：　式の設定をチェックしてください。")
            End If
        Loop
    End Function
    ''' <summary>
    ''' Finds the end of the first term of a full-width expression. mae is 1 when the expression
    ''' starts with "＋" or "－". ushiro is the position before the next sign outside parentheses and
    ''' square brackets, or the full length when there is none. Example: "２ｘ＋（ｙ－１）" gives mae 0 and
    ''' ushiro 2.
    ''' </summary>
    Sub KouIchiJohoZen(ByVal Exp As String, ByRef mae As Integer, ByRef ushiro As Integer)
        Dim i, a As Integer
        Dim BOXS As String
        a = 0
        BOXS = Left(Exp, 1)

        If BOXS = "＋" Or BOXS = "－" Then
            mae = 1
        Else
            mae = 0
        End If
        If mae = 1 Then
            i = 1
        Else
            i = 0
        End If

        Do
            i = i + 1
            BOXS = Mid(Exp, i, 1)

            If BOXS = "（" Or BOXS = "［" Then a = a + 1
            If BOXS = "）" Or BOXS = "］" Then a = a - 1
        Loop Until (BOXS = "＋" Or BOXS = "－") And a = 0 Or i > Len(Exp)
        ushiro = i - 1
    End Sub
    ''' <summary>
    ''' Returns the positions of the first top-level "（" and its matching "）". Both stay 0 when
    ''' there is no "（", and iUmc stays 0 if the group is not closed.
    ''' </summary>
    Sub KawatoriZen(ByVal Kou As String, ByRef iMmc As Integer, _
            ByRef iUmc As Integer)
        Dim BOXS As String
        Dim i, PO As Integer
        PO = 0 : iMmc = 0 : iUmc = 0
        If InStr(Kou, "（") = 0 Then
            Exit Sub
        End If
        For i = 1 To Len(Kou)
            BOXS = Mid(Kou, i, 1)
            If BOXS = "（" Then
                If (PO = 0) Then
                    iMmc = i
                End If
                PO = PO + 1
            End If

            If BOXS = "）" Then
                PO = PO - 1
                If PO = 0 Then
                    iUmc = i : Exit For
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Scans a full-width term. islash is the last "／" outside square brackets, iMkc and iUbc are
    ''' the last top-level "［" and "］", and ipm is the last "＋" or "－" inside square brackets; each
    ''' is 0 when absent. Parentheses do not change the depth.
    ''' </summary>
    Sub IchiJoHoZen(ByVal Exp As String, ByRef islash As Integer, _
        ByRef iMkc As Integer, ByRef iUbc As Integer, _
        ByRef ipm As Integer)
        Dim POS As Integer
        Dim BOXS As String
        Dim i As Integer
        POS = 0 : islash = 0
        iMkc = 0 : iUbc = 0 : ipm = 0
        POS = 0
        For i = 1 To Len(Exp)
            BOXS = Mid(Exp, i, 1)
            If (BOXS = "＋" Or BOXS = "－") And (POS > 0) Then ipm = i
            If BOXS = "［" Then
                If POS = 0 Then iMkc = i
                POS = POS + 1
            End If
            If POS = 0 And BOXS = "／" Then islash = i
            If BOXS = "］" Then
                POS = POS - 1
                If POS = 0 Then iUbc = i
            End If
        Next
    End Sub
    ''' <summary>
    ''' The title shows the name after the last directory separator. DataFileName must contain one
    ''' before its last character; otherwise the scan reaches position 0 and Mid throws.
    ''' </summary>
    Sub WindowTitle(ByVal DataFileName As String)
        Dim c As Integer
        c = Len(DataFileName)
        Do
            c = c - 1
        Loop Until Mid(DataFileName, c, 1) = IO.Path.DirectorySeparatorChar
        DataFileName = Right(DataFileName, Len(DataFileName) - c)
        Console.Title = "連立方程式　 問題 File [ " & DataFileName & " ]"
    End Sub
    Sub SeiShikiTsukuri(ByVal Exp As String, ByRef Shi As String, _
    ByRef Ka As String, ByRef Bo As String)
        Call PartsBunsu(Exp, Shi, Ka, Bo)
        Exp = ""
    End Sub
    ''' <summary>
    ''' Puts PKa on the main row and pads the other two rows with one full-width space per character
    ''' of PKa, so all three rows keep the same length in characters.
    ''' </summary>
    Sub PartsBunsu(ByVal PKa As String, ByRef Shi As String, _
        ByRef Ka As String, ByRef Bo As String)
        Ka = Ka & PKa
        Shi = Shi & PadSpace("　", Len(PKa))
        Bo = Bo & PadSpace("　", Len(PKa))
    End Sub
    ''' <summary>
    ''' Draws a fraction. The main row gets a rule as long as the longer part, and StringLine
    ''' centres the shorter of PShi and PBo before they are appended to the numerator and
    ''' denominator rows.
    ''' </summary>
    Sub PartsBunsu(ByVal PShi As String, ByVal PBo As String, _
        ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        Ka = Ka & StringLine(PShi, PBo)
        Shi = Shi & PShi
        Bo = Bo & PBo
    End Sub
    ''' <summary>
    ''' Returns a rule of "―" as long as the longer of ChS and ChB, and pads the shorter one in
    ''' place: half the difference in full-width spaces on each side, plus one half-width space on
    ''' each side when the difference is odd. Example: ChS "12" and ChB "3" give "――" and change ChB
    ''' to " 3 ".
    ''' </summary>
    Function StringLine(ByRef ChS As String, ByRef ChB As String) As String
        Dim g_h As String
        Dim KazuShi, i As Integer
        Dim Kigou As String = "―"
        Dim KazuBo As Integer
        Dim KazuTotal As Integer
        i = Len(ChS)
        KazuBo = Len(ChB)
        Dim kotae As String = ""
        For KazuShi = 1 To Math.Max(i, KazuBo)
            kotae = kotae & Kigou
        Next
        ' 両辺の差の1/2
        KazuTotal = Math.Abs(i - KazuBo)
        g_h = Fix(KazuTotal / 2)
        If i > KazuBo Then
            If 2 * Fix(KazuTotal / 2) < KazuTotal Then
                ChB = " " & ChB & " "
            End If
            ChB = PadSpace("　", g_h) & ChB & PadSpace("　", g_h)
        End If
        If i < KazuBo Then
            If 2 * Fix(KazuTotal / 2) < KazuTotal Then
                ChS = " " & ChS & " "
            End If
            ChS = PadSpace("　", g_h) & ChS & PadSpace("　", g_h)
        End If
        StringLine = kotae
    End Function
    ''' <summary>
    ''' Display width in full-width columns, where half-width "(", ")" and spaces count as half.
    ''' Example: "( x )" has length 5 and four such characters, giving 5 - 2 = 3. An odd count
    ''' leaves a half that is rounded when stored in the Integer result.
    ''' </summary>
    Function ZENBytes(ByVal Lk As String) As Integer
        Dim NIb As String
        Dim i, p As Integer
        p = 0
        For i = Len(Lk) To 1 Step -1
            If i <= (Len(Lk)) Then
                NIb = Mid(Lk, i, 1)
                If NIb = "(" Or NIb = ")" Or NIb = " " Then p = p + 1
            End If
        Next
        ZENBytes = Len(Lk) - p / 2

    End Function
    ''' <summary>
    ''' A count of zero or less gives an empty string.
    ''' </summary>
    Function PadSpace(ByVal Ch As String, ByVal n As Integer) As String
        Dim i As Integer, Kekka As String
        Kekka = ""
        For i = 1 To n
            Kekka = Kekka & Ch
        Next
        Return Kekka
    End Function
    ''' <summary>
    ''' Stores equation slot i: the display pair through ForDisp into column 1, and the inner pair
    ''' through ForIn into column 2. It then shows the slot when the debug flags are on. Callers may
    ''' pass the same strings for both forms or different ones.
    ''' </summary>
    Sub HozonExp(ByVal i As Integer, ByVal LeftExp As String, ByVal RightExp As String,
                        ByVal LE As String, ByVal RE As String)
        '       式の記憶 (表示形式と内部形式)
        MemLeftExp(i, 1) = ForDisp(LeftExp)
        MemRightExp(i, 1) = ForDisp(RightExp)
        MemLeftExp(i, 2) = ForIn(LE) : MemRightExp(i, 2) = ForIn(RE)
        Call Display(i)
    End Sub
    ''' <summary>
    ''' Removes each "[1]" coefficient. Walking the square brackets, it then turns those that
    ''' enclose a + or - into parentheses, and drops all remaining square brackets. Example:
    ''' "2[x-y]/3" becomes "2(x-y)/3" and "[1]x" becomes "x".
    ''' </summary>
    Function ForDisp(ByVal Exp As String) As String
        ' MemLeftExpに格納されているものは表示形式となっている。
        Dim Positions As Integer
        Dim po1, p2, kt As Integer
        Dim i, km As Integer
        Positions = InStr(Exp, "[1]")
        Do Until Positions = 0
            If Positions > 0 Then
                Exp = Left(Exp, Positions - 1) & Right(Exp, Len(Exp) - Positions - 2)
                Positions = InStr(Exp, "[1]")
            End If
        Loop
        km = InStr(1, Exp, "[")   'km : 角括弧の位置
        kt = InStr(1, Exp, "]")
        i = 1
        Do Until km = 0
            po1 = InStr(i, Exp, "+")
            p2 = InStr(i, Exp, "-")
            If (po1 < km Or kt < po1) And (p2 < km Or kt < p2) Then Exit Do
            po1 = InStr(km + 1, Exp, "+")
            p2 = InStr(km + 1, Exp, "-")
            '               角括弧内の + - 符号の存在検索
            If (km < po1 And po1 < kt) Or _
               (km < p2 And p2 < kt) Then
                Exp = Left(Exp, km - 1) & "(" & Mid(Exp, km + 1, kt - km - 1) & ")" & _
                    Right(Exp, Len(Exp) - kt)
            End If
            km = InStr(km, Exp, "[")
            IchiJoHoZen(StrConv(Exp, VbStrConv.Lowercase + VbStrConv.Wide), po1, km, kt, p2)
            i = km + 1
        Loop
        Exp = TransForm(Exp, "[", "", 1)
        Exp = TransForm(Exp, "]", "", 1)
        Return Exp
    End Function
    ''' <summary>
    ''' Builds the inner form used by CalkExpression, in which a fraction's numerator follows as a
    ''' parenthesised factor: "3x/4" becomes "3/4(x)" and "(x+1)/2" becomes "1/2(x+1)". Terms
    ''' without a slash are copied as they are. Each term is classified by the positions from
    ''' IchiJoHoZen and KawatoriZen, and nested parts are converted by recursion. A term that fits
    ''' no case is left out of the result.
    ''' </summary>
    Function ForIn(ByVal MainExp As String) As String
        ' 4d - 2d[x - 7y + (c + 5) / 2]への対応
        Dim NewExp, ChB As String
        Dim sang As String
        Dim ShikiKa As String
        ShikiKa = ""
        Dim iMkc, islash, iUbc, ipm, iMmc, iUmc As Integer
        Dim s_ushi, s_mae As Integer
        Do Until MainExp = ""

            Call KouIchiJohoZen(StrConv(MainExp, VbStrConv.Lowercase + VbStrConv.Wide), s_mae, s_ushi)

            If s_mae = 0 Then        ' 項の先頭に符号がない
                NewExp = Left(MainExp, s_ushi)
                MainExp = Right(MainExp, Len(MainExp) - s_ushi)
            Else                                ' 項の先頭が符号
                NewExp = Left(MainExp, s_mae)
                MainExp = Right(MainExp, Len(MainExp) - 1)
            End If

            '   分数の有無をチェック
            If InStr(NewExp, "/", CompareMethod.Binary) = 0 Then
                If DispCalkRoadInner Then Console.WriteLine("((1)) ax+by :" & NewExp)
                ShikiKa = ShikiKa & NewExp
                NewExp = ""
            End If
            Call IchiJoHoZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), islash, iMkc, iUbc, ipm)
            Call KawatoriZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), iMmc, iUmc)
            If NewExp <> "" And islash > 0 And ipm = 0 _
                And iMmc = iUmc Then
                If DispCalkRoadInner Then _
                    Console.WriteLine("((2)) a/b,ax/b,[a]x/b,[ax]/b" & vbCrLf & "Exp = " & NewExp)
                NewExp = TransForm(NewExp, "[", "", 1)
                NewExp = TransForm(NewExp, "]", "", 1)
                sang = NewExp
                CheckOperatorNum(sang)
                If sang <> "/" Then
                    Call IchiJoHoZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), islash, iMkc, iUbc, ipm)

                    ' A term that starts with a letter, such as "x/4", gets a coefficient of 1 and
                    ' becomes "1/4(x)". Otherwise the digits before the letters are the
                    ' coefficient, such as "3" in "3x/4".
                    If Left(NewExp, 1) = Left(sang, 1) Then
                        ChB = "1"
                    Else
                        ChB = Left(NewExp, islash - Len(sang))
                    End If
                    ShikiKa = ShikiKa & ChB & Right(NewExp, Len(NewExp) - islash + 1) & _
                        "(" & Left(sang, Len(sang) - 1) & ")"
                Else
                    ShikiKa = ShikiKa & NewExp
                End If
                NewExp = ""
            End If
            '   分子にカッコがある場合の精査
            If NewExp <> "" And 0 < iMkc And iUbc + 1 = iMmc And _
                iUmc + 1 = islash Then
                If DispCalkRoadInner Then _
                        Console.WriteLine("((3<-2>)) [a]( ～ )/b :" & "Exp = " & NewExp)
                NewExp = Mid(NewExp, iMkc + 1, iUbc - iMkc - 1) & _
                    Right(NewExp, Len(NewExp) - iMmc + 1)
                Call IchiJoHoZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), islash, iMkc, iUbc, ipm)
                Call KawatoriZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), iMmc, iUmc)

            End If

            If NewExp <> "" And iMkc = iUbc And 0 < iMmc And _
                iUmc + 1 = islash Then
                If DispCalkRoadInner Then _
                        Console.WriteLine("((3<-1>)) a( ～ )/b :" & "Exp = " & NewExp)
                NewExp = Left(NewExp, iMmc - 1) & "[" & _
                    Mid(NewExp, iMmc + 1, iUmc - iMmc - 1) & "]" & _
                    Right(NewExp, Len(NewExp) - iUmc)
                Call IchiJoHoZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), islash, iMkc, iUbc, ipm)
                Call KawatoriZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), iMmc, iUmc)
            End If
            '       <3>    [ ～ ]/b
            If NewExp <> "" And 0 < iMkc And iMkc < iUbc And _
                iUbc + 1 = islash And _
                (iMmc = iUmc Or iMkc < iMmc) Then
                If DispCalkRoadInner Then Console.WriteLine( _
                    "((3<0>)) [ ～ ]/b :" & "Exp = " & NewExp)
                '       [a]( ～ )/bの解消
                If iMkc > 1 Then
                    NewExp = "[" & Left(NewExp, iMkc - 1) & "(" & _
                        ForIn(Mid(NewExp, iMkc + 1, iUbc - iMkc - 1)) & ")]" & _
                        Right(NewExp, Len(NewExp) - iUbc)
                    Call IchiJoHoZen(StrConv(NewExp, VbStrConv.Lowercase + VbStrConv.Wide), islash, iMkc, iUbc, ipm)
                End If
                ShikiKa = ShikiKa & "1" & Right(NewExp, Len(NewExp) - islash + 1) & _
                        "(" & ForIn(Mid(NewExp, iMkc + 1, iUbc - iMkc - 1)) & ")"
                NewExp = ""

            End If
            '    分子が単独の場合
            If NewExp <> "" And 0 < iMmc And iUmc = Len(NewExp) Then
                If DispCalkRoadInner Then _
                    Console.WriteLine("((4)) a( ～ ) :" & vbCrLf & "Exp = " & NewExp)
                ShikiKa = ShikiKa & Left(NewExp, iMmc)
                ShikiKa = ShikiKa & ForIn(Mid(NewExp, iMmc + 1, iUmc - iMmc - 1))
                ShikiKa = ShikiKa & ")"
                NewExp = ""
            End If

            '    分数　(a/b)( ～ )のとき
            If NewExp <> "" And iMmc = 1 And _
                    Mid(NewExp, iUmc + 1, 1) = "(" Then
                If DispCalkRoadInner Then _
                    Console.WriteLine("((6)) (a/b)( ～ ) :" & vbCrLf & "Exp = " & NewExp)
                ShikiKa = ShikiKa & ForIn(Mid(NewExp, 2, iUmc - 2))
                ShikiKa = ShikiKa & "(" & ForIn(Mid(NewExp, iUmc + 2, Len(NewExp) - iUmc - 2))
                ShikiKa = ShikiKa & ")"
                NewExp = ""
            End If
            If NewExp <> "" And DispCalkRoadInner Then
                Console.WriteLine("内部式 未処理 : " & NewExp & " :")
                NewExp = ""
            End If
        Loop
        Return ShikiKa
    End Function
    ''' <summary>
    ''' Debug output of slot i's two forms, each shown only when its flag is set. The colour is set
    ''' back to the normal text colour afterwards.
    ''' </summary>
    Sub Display(ByVal i As Integer)
        '        計算過程の式の表示
        Console.ForegroundColor = ErrorColor
        If DispExpresion Then
            Console.WriteLine("[No." & i & "] MemLDisp  = " & MemLeftExp(i, 1) & _
                             "  MemRDisp  = " & MemRightExp(i, 1))
        End If
        If DispInnerExpresion Then
            Console.WriteLine("[      " & "MemLInner = " & MemLeftExp(i, 2) & _
                          "  MemRInner = " & MemRightExp(i, 2))
        End If
        If DispExpresion Or DispInnerExpresion Then Console.WriteLine()
        Console.ForegroundColor = MojiColor
    End Sub
End Module
