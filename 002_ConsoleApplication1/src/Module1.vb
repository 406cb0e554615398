' Reads a comma-separated problem file and prints each pair of simultaneous equations, first as
' typed and then laid out with stacked fractions, followed by its answer. Main calls Openning,
' then ReadProblem fills the shared arrays EachTitle, ProblemExp and Answer. The display loop
' walks the problems from 1 up to the first empty slot and pauses after every third. For each
' equation, ShikiHyoji checks brackets, stores the inner form, and has JointHenS and
' BunsuShikiTukuri build the numerator, main and denominator rows. BunsuShikiTukuri splits a side
' into terms and picks a layout from positions found by KouIchiJohoZen, IchiJoHoZen and
' KawatoriZen. Those helpers match only full-width signs and brackets, so text reaches them after
' StrConv to wide lowercase.
Imports Microsoft.VisualBasic.FileIO

Partial Module Module1
    Public MyFolder_Val As String = "."
    ''' <summary>
    ''' Read by ReadProblem and WindowTitle once Openning has returned.
    ''' </summary>
    Public DataFileName As String             ' 与式DATAファイル名.
    ''' <summary>
    ''' Set by ReadProblem to the number of complete records it read.
    ''' </summary>
    Public MaxShikiNo As Integer              ' 式の数.
    ''' <summary>
    ''' ReadProblem stops after ProbKazu complete records. The arrays below accept indices 0 to
    ''' ProbKazu + 1, and index 0 is not filled by ReadProblem.
    ''' </summary>
    Const ProbKazu As Integer = 100           ' 式の数の最大.
    Const Tekazu As Integer = 60              ' 式の項の最大.
    Public DB1Top = 30, DB1Left = 400
    ' 色見表
    Const MojiColor As ConsoleColor = ConsoleColor.White, BackChColor As ConsoleColor = ConsoleColor.DarkBlue
    Const PromptColor As ConsoleColor = ConsoleColor.Cyan, AttentColor As ConsoleColor = ConsoleColor.Yellow, ResultColor As ConsoleColor = ConsoleColor.Yellow, ErrorColor As ConsoleColor = ConsoleColor.Magenta
    ' 変数・配列　定義．
    Public EachTitle(ProbKazu + 1) As String
    ''' <summary>
    ''' Indexed as (problem, equation 1 or 2, side 1 for left or 2 for right); a side left blank in
    ''' the file is stored as "0".
    ''' </summary>
    Public ProblemExp(ProbKazu + 1, 2, 2) As String
    ''' <summary>
    ''' Holds fields 4 to 6 joined by commas, or only the final letter when field 5 ends in T, t, N
    ''' or n.
    ''' </summary>
    Public Answer(ProbKazu + 1) As String        ' 解答式 左辺+左項の区切り+右項の区切り
    ''' <summary>
    ''' Row i, column 1 holds a side as given and column 2 its ForIn form, both written by HozonExp
    ''' and read by Display.
    ''' </summary>
    Public MemLeftExp(Tekazu, 2) As String       ' 計算過程の左辺.
    Public MemRightExp(Tekazu, 2) As String      ' 計算過程の右辺.
    Public MemCommand(Tekazu) As String          ' 次の計算過程のコマンド
    ''' <summary>
    ''' DispCalkRoadHyoji traces which layout case BunsuShikiTukuri picks; DispCalkRoadInner traces
    ''' ForIn's rules and one BunsuShikiTukuri case.
    ''' </summary>
    Public DispCalkRoadHyoji As Boolean = False, DispCalkRoadInner As Boolean = False
    ' <デバッグ用の表示関係 変数　定義．>
    Public DispExpresion As Boolean = False      ' 計算過程の表示 True:表示Flag .
    Public DispInnerExpresion As Boolean = False ' 計算の内部式の表示 True:表示Flag .
    Dim LoopCounter As Integer = 0

    Sub Main()
        Dim MondaiNo As Integer

        ' Openning runs before ReadProblem and WindowTitle, which then use DataFileName.
        Openning()

        Console.SetWindowPosition(0, 0)
        Console.WindowHeight = Console.LargestWindowHeight - 5

        ReadProblem(DataFileName)         ' 問題(DATAファイル)を読み込む.
        ' 式の参照表示(Debug Mode)
        Dim DeBug_REF_Hyoji As Boolean = False
        ' When set, lists every problem up to the first empty left side and waits for Enter before
        ' the normal display.
        If DeBug_REF_Hyoji Then
            Dim MainCounter As Integer
            For MainCounter = 1 To ProbKazu
                If ProblemExp(MainCounter, 1, 1) = "" Then
                    Exit For
                End If
                Console.WriteLine(" < " & MainCounter & " >")
                Console.WriteLine(" " & ProblemExp(MainCounter, 1, 1) & " = " & ProblemExp(MainCounter, 1, 2))
                Console.WriteLine(" " & ProblemExp(MainCounter, 2, 1) & " = " & ProblemExp(MainCounter, 2, 2))
                Console.WriteLine("   " & Answer(MainCounter) & vbCrLf)
            Next
            Console.ReadLine()                                 ' close the console.
        End If
        WindowTitle(DataFileName)         ' Window Title

        MondaiNo = 1
        Console.ForegroundColor = ConsoleColor.Yellow
        Dim Dispflag As Integer
        Dispflag = 3
        ' A slot ReadProblem never filled holds Nothing, which compares equal to "", so the loop
        ' ends at the first unread problem.
        While ProblemExp(MondaiNo, 1, 1) <> "" '文章題とセット

            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ " & MondaiNo & " ]  " & EachTitle(MondaiNo))
            ' Prints a warning for each unbalanced or misordered bracket in the four sides; the
            ' display below goes on either way.
            SyutudaiTest(MondaiNo)

            Console.ForegroundColor = ConsoleColor.DarkYellow
            Console.WriteLine("[式設定] : " & ProblemExp(MondaiNo, 1, 1) & " = " & ProblemExp(MondaiNo, 1, 2))
            ' The first argument is the number printed after the laid-out equation.
            ShikiHyoji(1, ProblemExp(MondaiNo, 1, 1), ProblemExp(MondaiNo, 1, 2), 1)
            Console.ForegroundColor = ConsoleColor.DarkYellow
            Console.WriteLine()
            Console.WriteLine("[式設定] : " & ProblemExp(MondaiNo, 2, 1) & " = " & ProblemExp(MondaiNo, 2, 2))
            ShikiHyoji(2, ProblemExp(MondaiNo, 2, 1), ProblemExp(MondaiNo, 2, 2), 2)
            Console.ForegroundColor = ConsoleColor.DarkYellow
            Console.Write(vbCrLf & "[解答] : ")
            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine(Answer(MondaiNo))
            Console.ForegroundColor = ConsoleColor.Cyan
            Console.Write("----------------------------------")
            Console.WriteLine("     ・・・[ " & MondaiNo & " ]")

            ' Pauses after every third problem: for 6, 3 × Fix(6 / 3) = 6 matches, while for 7, 3
            ' × 2 = 6 does not.
            If Dispflag * Fix(MondaiNo / Dispflag) = MondaiNo Then
                Console.Write(vbCrLf & " Next Page ・・・[Enter] ")
                Console.ReadLine()
                Console.Clear()
            End If

            MondaiNo = MondaiNo + 1
        End While

        '-----------------
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write(vbCrLf & "  ・・・   End 　[Enter] ")
        ' Keeps the prompt's row so that, after Enter moves the cursor down, the farewell line is
        ' written over the prompt.
        Dim ypos = Console.CursorTop
        Console.ReadLine()                                 ' close the console.
        Console.CursorTop = ypos
        Console.WriteLine("  ・・・   End   ・・・・・・・・・   Bye !!")

        Console.ReadLine()                                 ' close the console.

    End Sub

    '**************************************************************
    '   文章題問題を読み込む.
    '**************************************************************
    Sub Openning()
        ' Held as Object, so ShowDialog is bound at run time; the console is cleared once the
        ' modal dialog closes.
        Dim MsgBoxForm As Object

        MsgBoxForm = New Dialog1
        Console.Title = "連立方程式 の 表示"
        Console.WriteLine("  Dataファイルを読み込みます。")

        MsgBoxForm.showdialog()

        Console.Clear()
    End Sub
    '****************************************************
    '　Dataファイルを読込み　配列へ設定.
    '****************************************************
    Sub ReadProblem(ByVal FileName As String)
        Dim i As Integer
        Dim icoma As Integer
        Dim j As Integer
        Dim ii As Integer
        Dim tencount As String

        ' Rows are split on commas. A line the parser cannot read raises MalformedLineException,
        ' and the Catch below skips that whole line after a message box.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(FileName)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(",")
            Dim currentRow As String()
            Dim currentField As String

            '  Loop until we hit the end of the file
            i = 1  ' Kazu

            While Not MyReader.EndOfData
                Try
                    'Get the next row
                    currentRow = MyReader.ReadFields
                    ' Each row starts a record at field 1, while i advances only when a record
                    ' completes. A row that ends early is therefore overwritten by the next row at
                    ' the same index.
                    icoma = 1
                    'Loop through each field in the line
                    For Each currentField In currentRow

                        ' All half-width spaces are removed first, so " 2x + 3y = 7" is read as
                        ' "2x+3y=7".
                        currentField = TransForm(currentField, " ", "", 1)
                        Select Case icoma

                            Case 1       ' Class 名 記入  例
                                EachTitle(i) = currentField
                                icoma = 2
                            Case 2       ' 式 記入
                                j = 1
CASE2_Shori:
                                Dim fugo As String
                                '     <式の設定用処理>
                                fugo = "="
                                ' Text before the first "=" is the left side and the rest the
                                ' right: "2x+3y=7" gives "2x+3y" and "7", and "=5" gives "0" and
                                ' "5".
                                ii = InStr(currentField, fugo)
                                ' Here and in field 3, a field without "=" jumps past the rest of
                                ' the row's fields; the next row restarts at field 1 with the same
                                ' i.
                                If ii <= 0 Then
                                    GoTo CASE2_NEXT_AFT
                                End If
                                ProblemExp(i, j, 1) = Microsoft.VisualBasic.Left(currentField, ii - 1)
                                If ProblemExp(i, j, 1) = "" Then            '//  20131007
                                    ProblemExp(i, j, 1) = "0"
                                End If
                                ProblemExp(i, j, 2) = Microsoft.VisualBasic.Right(currentField, Len(currentField) - ii)
                                If ProblemExp(i, j, 2) = "" Then            '//  20131007
                                    ProblemExp(i, j, 2) = "0"
                                End If
                                icoma = 3
                                ' Field 3 then fills equation 2 of the same problem.
                                j = 2
                            Case 3
                                Dim fugo As String
                                fugo = "="
                                ii = InStr(currentField, fugo)
                                If ii <= 0 Then             ' コマンド
                                    GoTo CASE2_NEXT_AFT
                                End If
                                ProblemExp(i, j, 1) = Microsoft.VisualBasic.Left(currentField, ii - 1)
                                If ProblemExp(i, j, 1) = "" Then            '//  20131007
                                    ProblemExp(i, j, 1) = "0"
                                End If
                                ProblemExp(i, j, 2) = Microsoft.VisualBasic.Right(currentField, Len(currentField) - ii)
                                If ProblemExp(i, j, 2) = "" Then            '//  20131007
                                    ProblemExp(i, j, 2) = "0"
                                End If
                                icoma = 4
                            Case 4
                                Answer(i) = currentField
                                tencount = Answer(i)
                                icoma = 5
                            Case 5
                                Answer(i) = Answer(i) & "," & currentField
                                Dim Fugo As String
                                Fugo = Microsoft.VisualBasic.Right(Answer(i), 1)
                                ' A closing letter at the end of field 5 finishes the record and
                                ' replaces the joined answer with that letter alone; otherwise
                                ' field 6 finishes it.
                                If Fugo = "T" Or Fugo = "t" Or Fugo = "N" Or Fugo = "n" Then        ' End caracter
                                    Answer(i) = Fugo
                                    icoma = 1
                                    i = i + 1
                                    ' After ProbKazu complete records the GoTo leaves the Using
                                    ' block, which disposes the reader.
                                    If i > ProbKazu Then
                                        GoTo PROBREAD_MAX
                                    End If
                                Else
                                    icoma = 6
                                End If
                            Case 6
                                Answer(i) = Answer(i) & "," & currentField
                                tencount = Answer(i)
                                icoma = 1
                                i = i + 1
                                If i > ProbKazu Then
                                    GoTo PROBREAD_MAX
                                End If
                        End Select
                    Next
CASE2_NEXT_AFT:
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try
            End While
PROBREAD_MAX:

        End Using
        ' i is one past the last complete record, so this is their count.
        MaxShikiNo = i - 1
    End Sub

    '*****************************************************
    '   問題を作成.
    '*****************************************************
    Sub MondaiTuketashi(ByVal i As Integer)
        '******************************************
        ' 内部連立方程式
        ProblemExp(i, 1, 1) = "(2x+3y)×2/3"
        ProblemExp(i, 1, 2) = "4x-9y"
        ProblemExp(i, 2, 1) = "(2x+3y)×25/3"
        ProblemExp(i, 2, 2) = "(2x+3y)×2/3"

        ' Slot i + 1 is also written, so i may be at most ProbKazu for the array bounds; titles
        ' and answers are left as they were.
        ProblemExp(i + 1, 1, 1) = "(2x+3y)÷2/34"
        ProblemExp(i + 1, 1, 2) = "(2x+3y)÷2/3"
        ProblemExp(i + 1, 2, 1) = "(2x+3y)×25/3"
        ProblemExp(i + 1, 2, 2) = "(2x/5+[3]y/7)×2/3"


    End Sub

    ''' <summary>
    ''' Each SubSyutudaiTest call is evaluated before its And, so all four sides are checked and
    ''' warned about even after one fails; the result is True only when all pass.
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
    ''' Runs three independent checks on one side and prints one warning for each that fails; an
    ''' empty side passes silently.
    ''' </summary>
    Function SubSyutudaiTest(ByVal Exp As String) As Boolean
        SubSyutudaiTest = True

        If Exp <> "" And Not (JigenKensaMaru(Exp)) Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(vbCrLf + "   " + Exp)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" : 丸括弧 ( ) をチェックしてください。")
            SubSyutudaiTest = False
        End If

        If Exp <> "" And Not (JigenKensaKaku(Exp)) Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(vbCrLf + "   " + Exp)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" : 角括弧 [ ] をチェックしてください。")
            SubSyutudaiTest = False
        End If

        If Exp <> "" And InStr(Exp, "])/") > 0 Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(vbCrLf + "   " + Exp)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" : 角括弧と丸括弧の順番を入替えてください。")
            SubSyutudaiTest = False
        End If
    End Function
    ' <前処理>
    Sub ShikiHyoji(ByVal i As Integer, ByVal LeftExp As String, ByVal RightExp As String, ByVal ShikiFlag As Integer)

        Dim LeftSlash, RightSlash As Integer
        Dim LeftShi, RightShi As String
        Dim LeftKa, RightKa As String
        Dim LeftBo, RightBo As String

        ' The rows start empty because JointHenS and PartsBunsu only append to them.
        LeftShi = "" : LeftKa = "" : LeftBo = ""
        RightShi = "" : RightKa = "" : RightBo = ""

        ' If a bracket check fails, ShikiKensa has already printed the reason and nothing is laid
        ' out.
        If ShikiKensa(LeftExp, RightExp, ShikiFlag) Then
            ' Stored in row 1 of MemLeftExp and MemRightExp whatever i is.
            HozonExp(1, LeftExp, RightExp, LeftExp, RightExp)
            LeftSlash = JointHenS(LeftExp, LeftShi, LeftKa, LeftBo)
            RightSlash = JointHenS(RightExp, RightShi, RightKa, RightBo)

            Console.ForegroundColor = ConsoleColor.White

            ' JointHenS returns 1 for a side containing a slash. When either side has one, the
            ' numerator and denominator rows are printed around the main row; otherwise only the
            ' main row is printed.
            If LeftSlash + RightSlash > 0 Then
                Console.WriteLine("　" & LeftShi & "   " & RightShi)
                Console.WriteLine("　" & LeftKa & " = " & RightKa & "   ・・・ [" & i & "]")
                Console.WriteLine("　" & LeftBo & "   " & RightBo)
            Else
                Console.WriteLine("　" & LeftKa & " = " & RightKa & "   ・・・ [" & i & "]")
            End If

        End If

    End Sub
    '◇分数を含む左辺の計算.
    Function JointHenS(Exp As String, ByRef Shi As String, ByRef Ka As String, ByRef Bo As String) As Integer
        Dim Fugo As String                    ' 項の間の符号．
        Dim SlashNo As Integer

        Fugo = ""
        ' The layout helpers match full-width characters only, so the side is widened and
        ' lowercased before anything else.
        Exp = Microsoft.VisualBasic.StrConv(Exp, VbStrConv.Wide Or VbStrConv.Lowercase)
        If InStr(Exp, "／") > 0 Then SlashNo = 1 Else SlashNo = 0
        ' When both "×" and "÷" occur, "÷" is used.
        If InStr(Exp, "×") > 0 Then Fugo = "×"
        If InStr(Exp, "÷") > 0 Then Fugo = "÷"
        If Fugo = "" Then
            BunsuShikiTukuri(Exp, Shi, Ka, Bo)     ' 分数が 無い場合.
        Else
            Dim MainShi, MainKa, MainBo As String
            MainShi = "" : MainKa = "" : MainBo = ""

            Dim Atoe As String
            ' Splits at the first operator. For "(2x+3y)×2/3" the factor "2/3" is laid out in its
            ' own rows, and the part before it loses its first and last characters, the outer
            ' round brackets, before layout.
            Atoe = Microsoft.VisualBasic.Right(Exp, Len(Exp) - InStr(Exp, Fugo))
            BunsuShikiTukuri(Atoe, MainShi, MainKa, MainBo)

            Exp = Microsoft.VisualBasic.Left(Exp, InStr(Exp, Fugo) - 1)
            Exp = Microsoft.VisualBasic.Mid(Exp, 2, Len(Exp) - 2)
            BunsuShikiTukuri(Exp, Shi, Ka, Bo)

            ' The bracketed part gets half-width "( " and " )" on the main row. The other rows are
            ' padded to the width ZENBytes measures, so the factor's rows start in the same
            ' column.
            Shi = "　" & Shi : Ka = "( " & Ka & " )" : Bo = "　" & Bo
            Shi = Shi & PadSpace("　", ZENBytes(Ka) - ZENBytes(Shi))        ' 行幅の調整
            Bo = Bo & PadSpace("　", ZENBytes(Ka) - ZENBytes(Bo))          ' 行幅の調整
            Shi = Shi & "　" & MainShi : Ka = Ka & Fugo & MainKa : Bo = Bo & "　" & MainBo
        End If
        ' PadSpace returns "" for a count of 0 or less, so a row already as wide as the main row
        ' is left unchanged.
        Shi = Shi & PadSpace("　", ZENBytes(Ka) - ZENBytes(Shi))        ' 行幅の調整
        Bo = Bo & PadSpace("　", ZENBytes(Ka) - ZENBytes(Bo))          ' 行幅の調整
        ' x becomes χ, and full-width round brackets become half-width ones with an inner space.
        MojiHenkan("ｘ", "χ", Shi, Ka, Bo)
        MojiHenkan("（", "( ", Shi, Ka, Bo)
        MojiHenkan("）", " )", Shi, Ka, Bo)

        JointHenS = SlashNo
    End Function
    ''' <summary>
    ''' The same replacement is applied to all three rows.
    ''' </summary>
    Sub MojiHenkan(Ato As String, toB As String, ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        Shi = TransForm(Shi, Ato, toB, 1)
        Ka = TransForm(Ka, Ato, toB, 1)
        Bo = TransForm(Bo, Ato, toB, 1)
    End Sub
    '***************************************************************************

    Function BunsuShikiTukuri(ByRef MainExp As String, ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        '**************************************************************************
        '   小括弧 の範囲と　各数式を分離 + 分割後の項のまとめ計算 + 一文字の処理.
        Dim SpExp As String
        Dim s_mae, m_mae, m_ushi, s_ushi As Integer
        Dim Slash As Integer
        Dim ASH As Integer
        Dim SyouKakko_mae, SyouKakko_ushi As Integer
        Dim MainKakko_mae, MainKakko_ushi As Integer
        Dim KyuKakko_mae, KyuKakko_ushi As Integer
        Dim KinouKakko_mae, Kinoukakko_ushi As Integer
        Dim MainKinoukakko_mae, MainKinoukakko_ushi As Integer
        Dim KakkoPM As Integer

        ' The result starts at 1 and becomes 0 once a term without a slash is laid out; cases (7)
        ' and (8) replace it with a recursive call's result.
        BunsuShikiTukuri = 1

        Dim NewExp, NewExp_mae, NewExp_Ka, NewExp_Bo As String
        Dim MainExp_mae, MainExp_ushi, MainKa_Shi, MainKa_Bo As String

        Do Until MainExp = ""
            ' MainExp must already be wide. Each pass splits off the next term as ForIn does, a
            ' leading sign becoming a term of its own, until MainExp is empty.
            KouIchiJohoZen(MainExp, s_mae, s_ushi)
            If s_mae = 0 Then
                NewExp = Microsoft.VisualBasic.Left(MainExp, s_ushi)                           ' ########　分割した　式の項
                MainExp = Microsoft.VisualBasic.Right(MainExp, Len(MainExp) - s_ushi)         ' ######## 　　　< 計算式における処理以外の項 >
            Else
                NewExp = Microsoft.VisualBasic.Left(MainExp, s_mae)            ' ######## 　式の項
                MainExp = Microsoft.VisualBasic.Right(MainExp, Len(MainExp) - 1)              ' ########　　　< 計算式における処理以外の項 >
            End If
            '       (1)"" / "" / ""
            If InStr(NewExp, "／") = 0 Then                                ' Slash が NewExp内に　無い場合. 
                If DispCalkRoadHyoji Then Console.WriteLine("<<1>> " & NewExp)
                ' A term without a slash goes on the main row with blanks above and below it.
                PartsBunsu(NewExp, Shi, Ka, Bo)
                NewExp = "" : BunsuShikiTukuri = 0
            End If
            IchiJoHoZen(NewExp, Slash, MainKakko_mae, MainKakko_ushi, ASH)
            KawatoriZen(NewExp, KyuKakko_mae, KyuKakko_ushi)

            ' A fraction with no brackets splits at the slash: "２／３" puts 2 above a one-character
            ' bar and 3 below.
            If NewExp <> "" And Slash > 0 And KyuKakko_mae = KyuKakko_ushi And MainKakko_mae = MainKakko_ushi Then
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母と** から 
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母と** から 
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母と** から 
                '    <<以下と類似 分数式の分母と分子が分離されており 式全体を一体として〔 〕で括る.>>
                '        で　m_mae > 0 And KyuKakko_mae = KyuKakko_ushi And MainKakko_mae = MainKakko_ushi
                '    <<以下と類似 分数式の分母と分子が分離されておらず 式全体を一体として〔 〕で括る必要があるもの>>
                '        で Slash > 0 And KyuKakko_mae = KyuKakko_ushi And MainKakko_mae = MainKakko_ushi 
                '       のものも式全体を一体として〔 〕で括る処理が必要となる. 同じものは一方にすること
                '       (2)
                If DispCalkRoadHyoji Then Console.WriteLine("<<2>> " & NewExp)
                '    ----------------
                NewExp = TransForm(NewExp, "［", "", 1)     ' 全体を 〔 〕に　したため．
                NewExp = TransForm(NewExp, "］", "", 1)
                IchiJoHoZen(NewExp, Slash, MainKakko_mae, MainKakko_ushi, ASH)
                PartsBunsu(Microsoft.VisualBasic.Left(NewExp, Slash - 1), Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - Slash), Shi, Ka, Bo)
                NewExp = ""
            End If

            ' A round group right before the slash is wrapped as ［（…）］ so the next rule takes it:
            ' "２（ｘ＋ｙ）／３" becomes "２［（ｘ＋ｙ）］／３". On empty text KyuKakko_mae is 0, so this test stays
            ' false without a NewExp check.
            If 0 < KyuKakko_mae And KyuKakko_ushi + 1 = Slash And MainKakko_mae = MainKakko_ushi Then
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母と** から ## これ等 3 数の関係 
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母と** から ## これ等 3 数の関係 
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母と** から ## これ等 3 数の関係 
                '       (3)
                If DispCalkRoadHyoji Then Console.WriteLine("<<2>>-<<3>> " & NewExp)
                '    ----------------
                NewExp = Microsoft.VisualBasic.Left(NewExp, KyuKakko_mae - 1) _
                    & "［（" _
                    & Microsoft.VisualBasic.Mid(NewExp, KyuKakko_mae + 1, KyuKakko_ushi - KyuKakko_mae - 1) _
                    & "）］" _
                    & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - KyuKakko_ushi)
                IchiJoHoZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide, 0), Slash, MainKakko_mae, MainKakko_ushi, ASH)
                KawatoriZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide, 0), KyuKakko_mae, KyuKakko_ushi)
            End If

            ' Takes the wrapped form: with its square brackets removed again, "２（ｘ＋ｙ）" goes above
            ' the bar and "３" below.
            If NewExp <> "" And Slash > 0 And 0 < MainKakko_mae And MainKakko_mae < KyuKakko_mae And KyuKakko_ushi < MainKakko_ushi And MainKakko_ushi + 1 = Slash Then
                '　＃＃＃＃　最も外側の分数全体を括弧でくくり分数式の分母のみ *** から 
                '          < 分母の式を分母と分子に分け 式全体を一体として〔 〕で括る必要がない. >
                '       (3)
                If DispCalkRoadHyoji Then Console.WriteLine("<<3>> " & NewExp)
                '    ----------------
                NewExp = TransForm(NewExp, "［", "", 1)     ' 全体を 〔 〕で括らなかったもの.
                NewExp = TransForm(NewExp, "］", "", 1)
                IchiJoHoZen(NewExp, Slash, MainKakko_mae, MainKakko_ushi, ASH)
                PartsBunsu(Microsoft.VisualBasic.Left(NewExp, Slash - 1), Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - Slash), Shi, Ka, Bo)
                NewExp = ""
            End If

            '       (4)
            '    ----------------
            If NewExp <> "" And Slash > 0 And KyuKakko_mae = KyuKakko_ushi And 0 < MainKakko_mae And MainKakko_ushi + 1 = Slash Then
                If MainKakko_mae > 1 Then
                    If DispCalkRoadInner Then Console.WriteLine("((5)) a[bx+cy]/d:" & NewExp)
                    NewExp = "［" _
                        & Microsoft.VisualBasic.Left(NewExp, MainKakko_mae - 1) _
                        & "（" _
                        & Microsoft.VisualBasic.Mid(NewExp, MainKakko_mae + 1, MainKakko_ushi - MainKakko_mae - 1) _
                        & "）］" _
                        & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - MainKakko_ushi)
                End If

                If DispCalkRoadHyoji Then Console.WriteLine("<<4>> " & NewExp)
                '    ----------------
                IchiJoHoZen(NewExp, Slash, MainKakko_mae, MainKakko_ushi, ASH)
                KawatoriZen(NewExp, KyuKakko_mae, KyuKakko_ushi)
                ' Mid from 2 takes the inside of the outer square group, which now starts at 1,
                ' and inner square brackets are shown as round ones. In the example, "２（ｘ＋ｙ）" goes
                ' above "３".
                SpExp = Microsoft.VisualBasic.Mid(NewExp, 2, MainKakko_ushi - 2)
                SpExp = TransForm(SpExp, "［", "（", 1)
                SpExp = TransForm(SpExp, "］", "）", 1)
                PartsBunsu(SpExp, Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - Slash), Shi, Ka, Bo)
                NewExp = ""
            End If

            ' A square group followed by more text before the slash: for "［２］ｘ／３", "２" goes over
            ' "３" and "ｘ" follows the fraction on the main row.
            If NewExp <> "" And Slash > 0 And KyuKakko_mae = KyuKakko_ushi And 0 < MainKakko_mae And MainKakko_mae < MainKakko_ushi And MainKakko_ushi + 1 < Slash Then
                ' ( ) / a / bx   or   ( ) / [ ] or  ( ) / (+-x)
                If DispCalkRoadHyoji Then Console.WriteLine("<<5>> " & NewExp)
                PartsBunsu(Microsoft.VisualBasic.Mid(NewExp, MainKakko_mae + 1, MainKakko_ushi - MainKakko_mae - 1), Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - Slash), Shi, Ka, Bo)
                PartsBunsu(Microsoft.VisualBasic.Mid(NewExp, MainKakko_ushi + 1, Slash - MainKakko_ushi - 1), Shi, Ka, Bo)
                NewExp = ""
            End If

            ' (6)	 ( ) ( )
            If NewExp <> "" And (MainKakko_mae <> 1 Or KyuKakko_ushi + 1 = Slash) And MainKakko_ushi <> Len(NewExp) Then
                KinouKakko_mae = InStr(NewExp, "）（")
                ' KinouKakko_mae marks the first "）（"; equal to KyuKakko_ushi, it means the first
                ' round group is followed directly by another. For "（ｘ／２）（ｙ＋１）" the first part
                ' loses its outer brackets, and "ｘ／２" and "（ｙ＋１）" are laid out by recursion.
                If KyuKakko_ushi = KinouKakko_mae Then
                    If DispCalkRoadHyoji Then Console.WriteLine("<<7>> " & NewExp)
                    MainExp_mae = Microsoft.VisualBasic.Left(NewExp, KinouKakko_mae)
                    If Microsoft.VisualBasic.Left(MainExp_mae, 1) = "（" Then
                        MainExp_mae = Microsoft.VisualBasic.Mid(MainExp_mae, 2, Len(MainExp_mae) - 2)
                    End If
                    ' Test (8) below has no NewExp check. With NewExp emptied, its length is 0,
                    ' which the lowered KyuKakko_ushi matches only if the first group ended at
                    ' position 2.
                    KyuKakko_ushi = KyuKakko_ushi - 2
                    NewExp = Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - KinouKakko_mae)
                    BunsuShikiTukuri(MainExp_mae, Shi, Ka, Bo)
                    BunsuShikiTukuri = BunsuShikiTukuri(NewExp, Shi, Ka, Bo)
                    NewExp = ""
                End If
                ' (8)
                If 0 < KyuKakko_mae And KyuKakko_ushi = Len(NewExp) Then
                    If DispCalkRoadHyoji Then Console.WriteLine("<<8>> " & NewExp)
                    MainExp_mae = Microsoft.VisualBasic.Left(NewExp, KyuKakko_mae)
                    PartsBunsu(MainExp_mae, Shi, Ka, Bo)
                    MainExp_ushi = Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - KyuKakko_ushi + 1)
                    NewExp = Microsoft.VisualBasic.Mid(NewExp, KyuKakko_mae + 1, KyuKakko_ushi - KyuKakko_mae - 1)
                    BunsuShikiTukuri = BunsuShikiTukuri(NewExp, Shi, Ka, Bo)
                    PartsBunsu(MainExp_ushi, Shi, Ka, Bo)
                    NewExp = ""
                End If
                ' (9)
                ' A bracketed coefficient before a round group: [2](x+y)/3 is laid out as [2(x+y)]/3.
                If 1 = MainKakko_mae And MainKakko_ushi + 1 = KyuKakko_mae And KyuKakko_ushi + 1 = Slash Then
                    If DispCalkRoadHyoji Then Console.WriteLine("<<9>> " & NewExp)
                    NewExp = "［" _
                        & Microsoft.VisualBasic.Mid(NewExp, MainKakko_mae + 1, MainKakko_ushi - MainKakko_mae - 1) _
                        & Microsoft.VisualBasic.Mid(NewExp, KyuKakko_mae, KyuKakko_ushi - KyuKakko_mae + 1) _
                        & "］" _
                        & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - KyuKakko_ushi)
                    ' The rebuilt "［２（ｘ＋ｙ）］／３" is taken by the rule that drops the square
                    ' brackets, putting "２（ｘ＋ｙ）" over "３".
                    BunsuShikiTukuri(NewExp, Shi, Ka, Bo)
                    NewExp = ""
                End If
            End If


            '***********************************************************************************
            If NewExp <> "" Then
                Console.ForegroundColor = ConsoleColor.Green
                Console.Write("「 ")
                Console.ForegroundColor = ConsoleColor.White
                Console.Write(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Narrow Or VbStrConv.Lowercase))
                Console.ForegroundColor = ConsoleColor.Green
                Console.WriteLine(" 」が、表示できません。")
            End If

        Loop
    End Function
    '**********************************************************************
    '  小括弧 の範囲を 算出 ( 主な数式の) ＊ − (−2, −1, 0) 
    '                                      (+1  0 +1) -> 数式の度合
    '**********************************************************************
    '   小括弧 一情報 :　Slash A/Bx 情報（文字単位）.
    Sub KouIchiJohoZen(ByVal Exp As String, ByRef mae As Integer, ByRef ushiro As Integer)
        Dim i As Integer, KigouNum As Integer
        Dim Moji, MyFug As String
        KigouNum = 0
        ' mae is 1 when the text starts with a full-width sign. Callers then cut off just that
        ' sign, and they use ushiro only when mae is 0.
        Moji = Microsoft.VisualBasic.Left(Exp, 1)
        If Moji = "＋" Or Moji = "－" Then          ' 項の間の符号．
            mae = 1                                 ' 項の+-の符号が前にある.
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
            Moji = Microsoft.VisualBasic.Mid(Exp, i, 1)
            If Moji = "（" Or Moji = "［" Then KigouNum = KigouNum + 1
            If Moji = "）" Or Moji = "］" Then KigouNum = KigouNum - 1
        Loop Until (Moji = "＋" Or Moji = "－" Or i > Len(Exp)) And KigouNum = 0
        ' The loop stops at the first sign outside round and square brackets, or past the end at
        ' depth 0, so ushiro is the term's length. "２ｘ＋ｙ" gives 2, and "（ｙ－１）" gives 5 because its
        ' "－" is inside brackets.
        ushiro = i - 1
    End Sub

    '***************************************************************************************
    '   小括弧の 前(開)と後(閉)の括弧の列位置を求める（行方向）FukugouFugou.前
    Sub KawatoriZen(ByVal Kou As String, ByRef iMmc As Integer, ByRef iUmc As Integer)
        Dim PMMoji As String
        Dim Moji As String
        Dim i As Integer, FugouNum As Integer
        FugouNum = 0
        ' Finds the first round group not nested in another, with iMmc at its "（" and iUmc at the
        ' matching "）". Square brackets are ignored. Both stay 0 without any "（", and an unclosed
        ' group leaves iUmc 0. For "２（ｘ＋（ｙ））" they are 2 and 8.
        iMmc = 0 : iUmc = 0

        If InStr(Kou, "（") = 0 Then                        ' Kouの中に( ) がないなら
            Exit Sub
        End If

        For i = 1 To Len(Kou)                               ' Kouにある( ) を探す．
            PMMoji = Microsoft.VisualBasic.Mid(Kou, i, 1)      ' PMには、括弧を順に算出
            '       開中括弧( ")の場合
            If PMMoji = "（" Then
                If FugouNum = 0 Then                            ' 開中括弧を記録()の場合
                    iMmc = i
                End If
                FugouNum = FugouNum + 1
            End If
            '       閉括弧)の場合
            If PMMoji = "）" Then
                FugouNum = FugouNum - 1
                If FugouNum = 0 Then                         ' ")" -> 閉括弧を記録.()の場合
                    iUmc = i
                    Exit Sub
                End If
            End If
        Next
    End Sub
    '   小括弧一情報. Slash A/Bx  列位置算出 Point: / ) ( の位置
    '                                             前   後
    Sub IchiJoHoZen(ByVal Exp As String, ByRef islash As Integer, ByRef iMkc As Integer, ByRef iUbc As Integer, ByRef ipm As Integer)
        Dim i As Integer, Moji As String
        Dim FugouNum As Integer
        FugouNum = 0
        ' In one pass after the reset, islash becomes the last "／" outside square brackets, since
        ' round brackets do not shield it. iMkc and iUbc mark the last top-level square group, and
        ' ipm the last sign inside square brackets. For "２［ｘ＋ｙ］／３" they are 7, 2, 6 and 4.
        islash = 0 : iMkc = 0 : iUbc = 0 : ipm = 0

        FugouNum = 0
        For i = 1 To Len(Exp)
            Moji = Microsoft.VisualBasic.Mid(Exp, i, 1)       ' * + 

            If (Moji = "＋" Or Moji = "－") And FugouNum > 0 Then
                ipm = i
            End If

            If Moji = "［" Then
                If FugouNum = 0 Then
                    iMkc = i
                End If
                FugouNum = FugouNum + 1
            End If
            If FugouNum = 0 And Moji = "／" Then
                islash = i                              ' 分数表示の "/"
            End If
            If Moji = "］" Then
                FugouNum = FugouNum - 1
                If FugouNum = 0 Then
                    iUbc = i
                End If
            End If
        Next
    End Sub

    '   Window Title に 問題ファイル名を表示.
    Sub WindowTitle(ByVal DataFileName As String)
        ' Shows only the file name: "folder\p.csv" gives "p.csv". DataFileName must contain the
        ' directory separator; with none, i reaches 0, where Mid raises an ArgumentException.
        Dim i As Integer
        i = Len(DataFileName)
        Do
            i = i - 1
        Loop Until Microsoft.VisualBasic.Mid(DataFileName, i, 1) = IO.Path.DirectorySeparatorChar
        DataFileName = Microsoft.VisualBasic.Right(DataFileName, Len(DataFileName) - i)
        Console.Title = "連立方程式　 問題 File [ " & DataFileName & " ]"
    End Sub

End Module
