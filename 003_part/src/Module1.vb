''' <summary>
''' Reads the problem file named by DataFileName and writes a solved copy into MyFolder_Val, in one
''' of three modes picked by the first command-line argument: one-variable linear equations,
''' two-variable linear systems, or one-variable linear inequalities. Each mode streams the file
''' line by line and copies rem lines unchanged. It checks every problem for stray characters,
''' unbalanced brackets and too many variables, and ends the program on the first failed check. The
''' two sides of a problem are joined as (left)-(right) and rewritten by ForIn. Trans_InnerForm then
''' gives every term an explicit sign, coefficient and denominator, Calk_Expression expands and
''' collects that, and Trans_OuterForm writes it back in user notation. The answer routines split
''' the collected expression into fractional coefficients and solve it in integer arithmetic,
''' reducing with GCM, and echo each solved line to the console as it's written.
''' </summary>
Module Module1
    Public DataFileTopFlag1, DataFileTopFlag2, DataFileName As String
    Public Switch As Integer = 1      ' 0: 一元一次方程式 , 1: 連立二元一次方程式
    ''' <summary>
    ''' Output files go under this folder; the main routines join it with a backslash, so "." puts
    ''' them in the working directory.
    ''' </summary>
    Public MyFolder_Val As String = "."    ' MyFolder ﾃﾞｨﾚｸﾄﾘ 名
    Public DB1Top As Object = 30, DB1Left As Object = 400
    ''' <summary>
    ''' When True, ForIn and MakeAnswerFuto print their intermediate steps and the cases they
    ''' matched to the console.
    ''' </summary>
    Public DispCalkRoadInner As Boolean = False

    Sub Main()

        ' The first command-line argument, 0, 1 or 2, selects the mode; 2 selects inequalities.
        If My.Application.CommandLineArgs.Count > 0 Then Switch = Val(My.Application.CommandLineArgs(0))
        ' Any other Switch value matches no case, so Main returns without opening a file.
        Select Case Switch
            Case 0
                DataFileTopFlag1 = "L-"
                DataFileTopFlag2 = "l-"
                IchiGenMain()
            Case 1
                DataFileTopFlag1 = "R-"
                DataFileTopFlag2 = "r-"
                RenrituMain()
            Case 2
                DataFileTopFlag1 = "F-"
                DataFileTopFlag2 = "f-"
                FutoMain()
        End Select
    End Sub

#Region "連立二元一次方程式 の依頼受くん"
    ''' <summary>
    ''' Shows the banner for simultaneous equations, then shows a Form1 instance modally; DB is
    ''' typed Object, so ShowDialog is late bound.
    ''' </summary>
    Sub OpenningRen()
        Dim DB As Object = New Form1
        System.Console.Title = "連立二元一次方程式 の 依頼 受 くん V1.01"
        Console.WriteLine()
        Console.WriteLine("  ○ ○ ○ ○ ○ ○ ○ ○ ○ ○ ○")
        Console.WriteLine(" ○                              ○")
        Console.WriteLine("○    　連立方程式　解の作成      ○")
        Console.WriteLine("○                              　○")
        Console.WriteLine("○          2018.4   Ver 1.01  　 ○")
        Console.WriteLine(" ○                              ○")
        Console.Write("  ○ ○ ○ ○ ○ ○ ○ ○ ○ ○ ○")
        ' ShowDialog blocks until the form closes, so RenrituMain reads DataFileName only after
        ' this returns; no code in this module assigns DataFileName.
        DB.showdialog()
        ' The colours are reset and the screen cleared so the problem output starts on a plain
        ' console.
        Console.BackgroundColor = ConsoleColor.Black
        Console.ForegroundColor = ConsoleColor.White
        Console.Clear()
    End Sub
    ''' <summary>
    ''' Reads each line of DataFileName; lines that pass MondaiHanteiRen are parsed as
    ''' Mem,equation1,equation2,... and rewritten with a solved answer, and all other lines are
    ''' copied as they are.
    ''' </summary>
    Sub RenrituMain()
        Dim KSTKP, ChkStrings, Exp1, Exp2, ExpKaki, Mem1, Mem2, Mem, Ans1 As String
        Dim LKN, LKB, LUK As Integer

        OpenningRen()
        Mem = ""
        Ans1 = ""
        ' LKN is the position of the last directory separator, so the Right call leaves just the
        ' file name; with no separator LKN is 0 and the whole name is kept.
        LKN = InStrRev(DataFileName, IO.Path.DirectorySeparatorChar)
        ' The writer below opens in append mode, so any old output is deleted first to stop
        ' results piling up between runs; File.Delete doesn't fail when the file is absent.
        IO.File.Delete(MyFolder_Val & "\R-Treat " & Right(DataFileName, Len(DataFileName) - LKN))
        KSTKP = MyFolder_Val & "\R-Treat " & Right(DataFileName, Len(DataFileName) - LKN)
        WindowTitle(DataFileName)
        ' Both files use the system default encoding, so the output is written in the same
        ' encoding the input is read with.
        Dim srR As New IO.StreamReader(DataFileName, System.Text.Encoding.Default)
        Dim srW As New IO.StreamWriter(KSTKP, True, System.Text.Encoding.Default)
        Do Until srR.EndOfStream
            ChkStrings = srR.ReadLine()
            ' MondaiHanteiRen accepts only non-rem lines with exactly four or five commas, which
            ' also guarantees the comma that RenErrorCheck needs after each equation.
            If MondaiHanteiRen(ChkStrings) = True Then
                LKB = InStr(ChkStrings, ",")
                If LKB > 0 Then
                    Mem = Left(ChkStrings, LKB - 1)
                    ' Mem keeps its spaces, but spaces are removed from everything after it, so
                    ' all later positions index the compacted text.
                    ChkStrings = TransForm(Right(ChkStrings, Len(ChkStrings) - LKB), " ", "", 1)
                    If RenErrorCheck(ChkStrings, Mem) = True Then
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.Write(vbCrLf & "　上記を修正の後、再実行してください。　")
                        Console.ReadLine()
                    End If
                    ' An = that lies after the first comma belongs to the next field, so LUK is
                    ' cleared to keep Exp1 and Mem1 inside the first equation.
                    LKB = InStr(ChkStrings, ",")
                    LUK = InStr(ChkStrings, "=") : If LUK > LKB Then LUK = 0
                    ' A first equation with no = writes nothing for this line, not even the
                    ' original text.
                    If LUK > 0 Then
                        Exp1 = TransForm(Left(ChkStrings, LUK - 1), " ", "", 1)
                        Mem1 = TransForm(Mid(ChkStrings, LUK + 1, LKB - LUK - 1), " ", "", 1)
                        ' ChkStrings now starts at the second equation, and the same comma and =
                        ' search runs on it.
                        ChkStrings = Right(ChkStrings, Len(ChkStrings) - LKB)
                        LKB = InStr(ChkStrings, ",")
                        LUK = InStr(ChkStrings, "=") : If LUK > LKB Then LUK = 0
                        Exp2 = ""
                        Mem2 = ""
                        ' Without an = in the second equation, Exp2 and Mem2 stay empty and the
                        ' answer becomes "?".
                        If LUK > 0 Then
                            Exp2 = TransForm(Left(ChkStrings, LUK - 1), " ", "", 1)
                            Mem2 = TransForm(Mid(ChkStrings, LUK + 1, LKB - LUK - 1), " ", "", 1)
                        End If
                        If Exp1 <> "" And Mem1 <> "" And Exp2 <> "" And Mem2 <> "" Then
                            Ans1 = MakeAnswerRen(Exp1, Mem1, Exp2, Mem2)
                        Else
                            Ans1 = "?"
                        End If
                        ' The line is rebuilt from the parsed fields, so any old answer text is
                        ' replaced; ExpKaki already ends in vbCrLf and WriteLine adds another, so
                        ' each result is followed by an empty line.
                        ExpKaki = Mem & "," & Exp1 & "=" & Mem1 & "," & Exp2 & "=" & Mem2 & "," & Ans1 & vbCrLf
                        Console.WriteLine(ExpKaki)
                        srW.WriteLine(ExpKaki)
                    End If
                End If

            Else
                ' Rem lines and lines with the wrong comma count are copied unchanged.
                srW.WriteLine(ChkStrings)
            End If
        Loop
        srW.Close()
        srR.Close()
    End Sub
    ''' <summary>
    ''' Exp2 is the text after Mem, in the form equation1,equation2,...; it must hold at least two
    ''' commas, because both Left calls take the position of a comma minus one.
    ''' </summary>
    Function RenErrorCheck(Exp2 As String, Mem As String) As Boolean

        Dim Moto As String
        Dim LKN, PKw As Integer
        Dim ErrDat As Boolean = False

        LKN = InStr(Exp2, ",")
        Moto = Left(Exp2, LKN - 1)
        Exp2 = Right(Exp2, Len(Exp2) - LKN)
        PKw = InStr(Exp2, ",")
        Exp2 = Left(Exp2, PKw - 1)
        ' Both equations are non-empty here; each is checked for stray characters and brackets and
        ' may use at most two distinct letters.
        If LKN > 1 And PKw > 1 Then
            ErrDat = KigouCheck(Mem & " ①", Moto)
            ErrDat = ErrDat Or HensuCheck(Mem & " ①", Moto, 2)
            ErrDat = ErrDat Or KigouCheck(Mem & " ②", Exp2)
            ErrDat = ErrDat Or HensuCheck(Mem & " ②", Exp2, 2)
        Else
            If LKN = 0 Or Moto = "" Then
                Console.WriteLine("①式が有りません")
                ErrDat = True
            End If
            If PKw = 0 Or Exp2 = "" Then
                Console.WriteLine("②式が有りません")
                ErrDat = True
            End If
        End If


        ' End stops the whole program once Enter is pressed, so no later line of the file is
        ' processed.
        If ErrDat = True Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(vbCrLf & "　上記を修正の後、再実行してください。　")
            Console.ReadLine()
            End
        End If
        RenErrorCheck = ErrDat

    End Function
    ''' <summary>
    ''' Turns each equation into (left)-(right)=0, reads its three coefficients, lines the x and y
    ''' columns up, and solves by Cramer's rule; the result reads (x,y)=(p,q), (x,y)=T or (x,y)=N.
    ''' </summary>
    Function MakeAnswerRen(LExp1 As String, RExp1 As String, LExp2 As String, RExp2 As String) As String

        Dim ChkS1, ChkS2, BunSi1, BunSi2, PMH1, PMH2 As String
        Dim i, Kouyaku, P1, P2, P3, TmpKei As Integer
        Dim KeiK(3), KeiL(3) As Integer
        Dim aA(3), aC(3) As String

        ChkS1 = CalkExpression("(" & ForIn(LExp1) & ")-(" & ForIn(RExp1) & ")")
        ' KeisuTsukuri fills coefficient and variable-name pairs for slots 1 to 3 in the order the
        ' collected expression lists its terms.
        KeisuTsukuri(ChkS1, KeiK(1), aA(1), KeiK(2), aA(2), KeiK(3), aA(3))
        ' These lines and the similar ones below print every reordering stage on each run,
        ' whatever DispCalkRoadInner is.
        Console.WriteLine(ChkS1 & "  :" & KeiK(1) & "|" & aA(1) & "|" & KeiK(2) & "|" & aA(2) & "|" & KeiK(3) & "|" & aA(3))
        ChkS2 = CalkExpression("(" & ForIn(LExp2) & ")-(" & ForIn(RExp2) & ")")
        KeisuTsukuri(ChkS2, KeiL(1), aC(1), KeiL(2), aC(2), KeiL(3), aC(3))
        Console.WriteLine(ChkS2 & "  :" & KeiL(1) & "|" & aC(1) & "|" & KeiL(2) & "|" & aC(2) & "|" & KeiL(3) & "|" & aC(3))

        ' A constant may land in slot 1 or 2; any nonzero term with no letters is swapped into
        ' slot 3 so slots 1 and 2 hold the variables.
        For i = 1 To 2
            If KeiK(i) <> 0 And aA(i) = "" Then
                TmpKei = KeiK(3) : PMH1 = aA(3)
                KeiK(3) = KeiK(i) : aA(3) = aA(i)
                KeiK(i) = TmpKei : aA(i) = PMH1
            End If
            If KeiL(i) <> 0 And aC(i) = "" Then
                TmpKei = KeiL(3) : PMH1 = aC(3)
                KeiL(3) = KeiL(i) : aC(3) = aC(i)
                KeiL(i) = TmpKei : aC(i) = PMH1
            End If
        Next

        Console.WriteLine("1K " & KeiK(1) & " " & aA(1) & " : " & KeiK(2) & " " & aA(2) & " : " & KeiK(3) & " " & aA(3))
        Console.WriteLine("1L " & KeiL(1) & " " & aC(1) & " : " & KeiL(2) & " " & aC(2) & " : " & KeiL(3) & " " & aC(3))
        ' When both equations name a slot-1 variable and the names differ, equation 2's slots 1
        ' and 2 are swapped; x+2y-1 with 3y+x-2 then has x first in both.
        If aA(1) <> aC(1) And aA(1) <> "" And aC(1) <> "" Then
            TmpKei = KeiL(2) : PMH1 = aC(2)
            KeiL(2) = KeiL(1) : aC(2) = aC(1)
            KeiL(1) = TmpKei : aC(1) = PMH1
        End If
        Console.WriteLine("2K " & KeiK(1) & " " & aA(1) & " : " & KeiK(2) & " " & aA(2) & " : " & KeiK(3) & " " & aA(3))
        Console.WriteLine("2L " & KeiL(1) & " " & aC(1) & " : " & KeiL(2) & " " & aC(2) & " : " & KeiL(3) & " " & aC(3))
        ' Reached when the slot-1 names still differ and neither equation has a slot-2 term;
        ' equation 2's slot-1 term is then moved to slot 2.
        If aA(1) <> aC(1) And KeiK(2) = 0 And KeiL(2) = 0 Then
            TmpKei = KeiL(2) : PMH1 = aC(2)
            KeiL(2) = KeiL(1) : aC(2) = aC(1)
            KeiL(1) = TmpKei : aC(1) = PMH1
        End If
        ' When neither equation has a slot-1 term and their slot-2 names differ, equation 2's
        ' slot-2 term moves to slot 1.
        If KeiK(1) = 0 And KeiL(1) = 0 And aA(2) <> aC(2) Then
            TmpKei = KeiL(2) : PMH1 = aC(2)
            KeiL(2) = KeiL(1) : aC(2) = aC(1)
            KeiL(1) = TmpKei : aC(1) = PMH1
        End If
        Console.WriteLine("3K " & KeiK(1) & " " & aA(1) & " : " & KeiK(2) & " " & aA(2) & " : " & KeiK(3) & " " & aA(3))
        Console.WriteLine("3L " & KeiL(1) & " " & aC(1) & " : " & KeiL(2) & " " & aC(2) & " : " & KeiL(3) & " " & aC(3))

        ' With a1·x+b1·y+c1=0 and a2·x+b2·y+c2=0, P1 is the determinant a1b2−b1a2, and P2 and P3
        ' are the numerators of x and y.
        P1 = KeiK(1) * KeiL(2) - KeiK(2) * KeiL(1)
        P2 = KeiK(2) * KeiL(3) - KeiK(3) * KeiL(2)
        P3 = KeiK(3) * KeiL(1) - KeiK(1) * KeiL(3)
        BunSi1 = "" : BunSi2 = ""

        ' Names come from equation 1, or from equation 2 where equation 1 leaves the slot empty;
        ' with x-2=0 and y-3=0, P1=1, P2=2 and P3=3, and the answer is (x,y)=(2,3).
        PMH1 = aA(1) : If PMH1 = "" Then PMH1 = aC(1)
        PMH2 = aA(2) : If PMH2 = "" Then PMH2 = aC(2)
        ' A zero determinant has no single solution: the answer ends in T when both numerators are
        ' also zero, and in N otherwise.
        If P1 = 0 Then
            Console.WriteLine("XShi = " & P2 & "  YShi = " & P3 & "   BunBo = " & P1)
            If P2 = 0 And P3 = 0 Then
                MakeAnswerRen = "(" & PMH1 & "," & PMH2 & ")=T"  ' True 
            Else
                MakeAnswerRen = "(" & PMH1 & "," & PMH2 & ")=N"  ' 不能
            End If
        Else
            ' With x+y-3 and x-y-1, P1=-2, P2=-4 and P3=-2 become 2, 4 and 2, and the reductions
            ' below give (x,y)=(2,1).
            If P1 < 0 Then  ' 分母は絶えず正
                P2 = -1 * P2 : P3 = -1 * P3 : P1 = Math.Abs(P1)
            End If
            Kouyaku = GCM(P1, Math.Abs(P2))
            ' GCM returns 1 for zero, so a zero numerator needs its own test to print plain 0.
            ' Example: P1=4 and P2=6 give Kouyaku 2 and "3/2".
            If Kouyaku = P1 Or P2 = 0 Then
                BunSi1 = P2 / Kouyaku
            Else
                BunSi1 = (P2 / Kouyaku) & "/" & (P1 / Kouyaku)
            End If
            Kouyaku = GCM(P1, Math.Abs(P3))
            If Kouyaku = P1 Or P3 = 0 Then
                BunSi2 = P3 / Kouyaku
            Else
                BunSi2 = (P3 / Kouyaku) & "/" & (P1 / Kouyaku)
            End If
            MakeAnswerRen = "(" & PMH1 & "," & PMH2 & ")=(" &
                            BunSi1 & "," &
                            BunSi2 & ")"
        End If

    End Function
    ''' <summary>
    ''' Reads the first three terms of a collected expression such as 2x+3y-5 into integer
    ''' coefficients A, B, C and their letter parts; any text after the third term is not read.
    ''' </summary>
    Sub KeisuTsukuri(Exp As String, ByRef A As Integer, ByRef ACh As String, ByRef B As Integer, ByRef BCh As String, ByRef C As Integer, ByRef CCh As String)

        Dim mae, ushiro, Bo1, Shi1, Bo2, Shi2, Bo3, Shi3 As Integer
        Dim Gmem, BS As String

        Gmem = ""
        ' KouIchiJohoZen gives the length of the first term, which is cut off and passed to
        ' BunsuBunkai; a missing term comes back as coefficient 0 over 1, so expressions with
        ' fewer than three terms still fill all slots.
        KouIchiJohoZen(StrConv(Exp, VbStrConv.Wide Or VbStrConv.Lowercase), mae, ushiro)
        BS = Left(Exp, ushiro)
        Exp = Right(Exp, Len(Exp) - ushiro)
        BunsuBunkai(BS, ACh, Shi1, Bo1, Gmem)
        ' BunsuBunkai hands the sign back separately in Gmem, so it's applied to the numerator
        ' here.
        If Gmem = "-" Then Shi1 = -1 * Shi1
        KouIchiJohoZen(StrConv(Exp, VbStrConv.Wide Or VbStrConv.Lowercase), mae, ushiro)
        BS = Left(Exp, ushiro)
        Exp = Right(Exp, Len(Exp) - ushiro)
        BunsuBunkai(BS, BCh, Shi2, Bo2, Gmem)
        If Gmem = "-" Then Shi2 = -1 * Shi2
        KouIchiJohoZen(StrConv(Exp, VbStrConv.Wide Or VbStrConv.Lowercase), mae, ushiro)
        BS = Left(Exp, ushiro)
        Exp = Right(Exp, Len(Exp) - ushiro)
        BunsuBunkai(BS, CCh, Shi3, Bo3, Gmem)
        If Gmem = "-" Then Shi3 = -1 * Shi3
        ' Cross-multiplies the three fractions onto a common denominator. Example: x/2+y/3-1 gives
        ' Shi1 1·3·1=3, Shi2 2·1·1=2 and Shi3 2·3·(-1)=-6. GCM 1 then leaves 3x+2y-6.
        Shi1 = Shi1 * Bo2 * Bo3
        Shi2 = Bo1 * Shi2 * Bo3
        Shi3 = Bo1 * Bo2 * Shi3
        ' GCM returns 1 when either argument is 0, so a zero in any slot stops the reduction: 2x+4
        ' stays 2, 4 and 0. Scaling an equation doesn't change its solution, so this is harmless
        ' for Cramer's rule.
        Dim ckou As Integer = GCM(Shi1, GCM(Shi2, Shi3))
        ' Each numerator is a multiple of ckou, so these divisions are exact before the values are
        ' stored back as Integer.
        A = Shi1 / ckou
        B = Shi2 / ckou
        C = Shi3 / ckou
    End Sub
    ''' <summary>
    ''' True only for a non-rem line with exactly four or five commas, such as No1,x+y=3,x-y=1,,
    ''' with four.
    ''' </summary>
    Function MondaiHanteiRen(StringLine As String) As Boolean

        ' The test narrows and lowercases first, so REM and its full-width form are treated as rem
        ' too.
        If StrConv(Left(StringLine, 3), VbStrConv.Narrow Or VbStrConv.Lowercase) = "rem" Then Return False
        Dim k As Integer
        k = InStr(StringLine, ",")
        If k = 0 Then Return False
        k = InStr(k + 1, StringLine, ",")
        If k = 0 Then Return False
        k = InStr(k + 1, StringLine, ",")
        If k = 0 Then Return False
        k = InStr(k + 1, StringLine, ",")
        ' k is the fourth comma and k2 the one after it; a line with only three commas makes k 0,
        ' so k2 becomes the first comma and neither equals the last.
        Dim k2 As Integer = InStr(k + 1, StringLine, ",")
        Dim i As Integer = InStrRev(StringLine, ",")
        If k = i Or k2 = i Then
            Return True
        End If
        Return False

    End Function
#End Region

#Region "一元一次方程式 の依頼受くん"
    ''' <summary>
    ''' Shows the banner for one-variable equations, then shows a Form1 instance modally before the
    ''' screen is cleared.
    ''' </summary>
    Sub OpenningIchi()
        Dim DB As Object = New Form1
        System.Console.Title = "一元一次方程式 の 依頼 受 くん V2.01"
        Console.WriteLine()
        Console.WriteLine("  ○ ○ ○ ○ ○ ○ ○ ○ ○ ○ ○")
        Console.WriteLine(" ○                              ○")
        Console.WriteLine(" ○   一元一次方程式　解の制作   ○")
        Console.WriteLine("○                                ○")
        Console.WriteLine(" ○          2018.4   Ver 2.01   ○")
        Console.WriteLine(" ○                              ○")
        Console.Write("  ○ ○ ○ ○ ○ ○ ○ ○ ○ ○ ○")
        DB.showdialog()
        Console.BackgroundColor = ConsoleColor.Black
        Console.ForegroundColor = ConsoleColor.White
        Console.Clear()
    End Sub
    ''' <summary>
    ''' Solves lines of the form Mem,equation,answer from DataFileName and writes them with new
    ''' answers; rem lines are copied, and every other line is left out of the output.
    ''' </summary>
    Sub IchiGenMain()
        Dim KSTKP, NFName As String
        Dim LKN, LKB, LUK As Integer
        Dim Exp, ChkStrings, ExpKaki, Mem, Ans As String

        OpenningIchi()
        Mem = ""
        Ans = ""
        LKN = InStrRev(DataFileName, IO.Path.DirectorySeparatorChar)
        NFName = Right(DataFileName, Len(DataFileName) - LKN)
        ' The old output is deleted because the writer below appends.
        IO.File.Delete(MyFolder_Val & "\L-ReMake " & NFName)
        KSTKP = MyFolder_Val & "\L-ReMake " & NFName
        WindowTitle(DataFileName)
        Dim srR As New IO.StreamReader(DataFileName, System.Text.Encoding.Default)
        Dim srW As New IO.StreamWriter(KSTKP, True, System.Text.Encoding.Default)
        Do Until srR.EndOfStream
            ChkStrings = srR.ReadLine()
            If StrConv(Left(ChkStrings, 3), VbStrConv.Narrow Or VbStrConv.Lowercase) = "rem" Then
                srW.WriteLine(ChkStrings)
            Else
                ' Unlike the other modes, spaces are removed from the whole line, Mem included.
                ChkStrings = TransForm(ChkStrings, " ", "", 1)
                LKB = InStr(ChkStrings, ",")
                ' A line with no comma at all is dropped.
                If LKB > 0 Then
                    Mem = Left(ChkStrings, LKB - 1)
                    ChkStrings = Right(ChkStrings, Len(ChkStrings) - LKB)
                    ' IchigenError has already shown the error and waited for Enter; End then
                    ' stops the program.
                    If IchigenError(DataFileName, Mem, ChkStrings) = True Then End
                    LKB = InStr(ChkStrings, ",")
                    ' LKB > 1 needs a non-empty equation field, and matching InStrRev means
                    ' exactly one comma is left, so only lines with exactly two commas in all are
                    ' solved.
                    If LKB > 1 And InStrRev(ChkStrings, ",") = LKB Then
                        LUK = InStr(ChkStrings, "=") : If LUK > LKB Then LUK = 0
                        If LUK > 0 Then
                            Exp = TransForm(Left(ChkStrings, LUK - 1), " ", "", 1)
                            Dim Ans1 As String = TransForm(Mid(ChkStrings, LUK + 1, LKB - LUK - 1), " ", "", 1)
                            ' "?" is written only when both sides of the = are empty.
                            If Exp <> "" Or Ans1 <> "" Then
                                Ans = MakeAnswerLin(Exp, Ans1)
                            Else
                                Ans = "?"
                            End If
                            ' ExpKaki ends in vbCrLf and WriteLine adds another line break, so
                            ' each result is followed by an empty line.
                            ExpKaki = Mem & "," & Exp & "=" & Ans1 & "," & Ans & vbCrLf
                            Console.WriteLine(ExpKaki)
                            srW.WriteLine(ExpKaki)
                        End If
                    End If
                End If
            End If
        Loop
        srW.Close()
        srR.Close()
    End Sub
    ''' <summary>
    ''' Checks only the equation part of Ch, the text before its first comma, for stray characters,
    ''' unbalanced brackets and more than one variable letter.
    ''' </summary>
    Function IchigenError(DataFileName As String, Mem As String, Ch As String) As Boolean

        Dim ChCou As Integer
        Dim Err As Boolean = False

        ChCou = InStr(Ch, ",")
        If ChCou > 0 Then
            Ch = Left(Ch, ChCou - 1)
        End If
        Err = KigouCheck(Mem, Ch)
        Err = Err Or HensuCheck(Mem, Ch, 1)
        ' The prompt waits for Enter; the caller ends the program when True comes back.
        If Err = True Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(vbCrLf & "　上記を修正の後、再実行してください。　")
            Console.ReadLine()
        End If
        IchigenError = Err
    End Function
    ''' <summary>
    ''' Counts the distinct letters a to z in Ch and, when there are more than Syusu, prints them
    ''' and returns True; otherwise it returns False. With 2x+3y=z and Syusu 2 the count is 3 and
    ''' the list reads x  y  z.
    ''' </summary>
    Function HensuCheck(Mem As String, Ch As String, Syusu As Integer) As Boolean

        Dim Hcouter(26) As Integer
        Dim Alphabet As String = "abcdefghijklmnopqrstuvwxyz"
        Dim Ji As String
        Dim i, cou As Integer

        Ji = ""
        For i = 26 To 1 Step -1
            Hcouter(i) = 0
        Next
        ' Narrowed and lowercased first, so X, x and full-width x all count as one variable.
        Ch = StrConv(Ch, VbStrConv.Narrow Or VbStrConv.Lowercase)
        For i = Len(Ch) To 1 Step -1
            Select Case Mid(Ch, i, 1)
                Case "a" : Hcouter(1) = 1
                Case "b" : Hcouter(2) = 1
                Case "c" : Hcouter(3) = 1
                Case "d" : Hcouter(4) = 1
                Case "e" : Hcouter(5) = 1
                Case "f" : Hcouter(6) = 1
                Case "g" : Hcouter(7) = 1
                Case "h" : Hcouter(8) = 1
                Case "i" : Hcouter(9) = 1
                Case "j" : Hcouter(10) = 1
                Case "k" : Hcouter(11) = 1
                Case "l" : Hcouter(12) = 1
                Case "m" : Hcouter(13) = 1
                Case "n" : Hcouter(14) = 1
                Case "o" : Hcouter(15) = 1
                Case "p" : Hcouter(16) = 1
                Case "q" : Hcouter(17) = 1
                Case "r" : Hcouter(18) = 1
                Case "s" : Hcouter(19) = 1
                Case "t" : Hcouter(20) = 1
                Case "u" : Hcouter(21) = 1
                Case "v" : Hcouter(22) = 1
                Case "w" : Hcouter(23) = 1
                Case "x" : Hcouter(24) = 1
                Case "y" : Hcouter(25) = 1
                Case "z" : Hcouter(26) = 1
            End Select
        Next
        ' cou adds up the 0 or 1 flags, so it's the number of distinct letters; Ji lists them in
        ' alphabetical order, two spaces apart.
        cou = 0
        For i = 1 To 26
            cou = cou + Hcouter(i)
            If Hcouter(i) > 0 Then
                If Len(Ji) > 0 Then Ji = Ji & "  "
                Ji = Ji & Mid(Alphabet, i, 1)
            End If
        Next
        If cou > Syusu Then
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.Write(vbCrLf & "  Error: ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(DataFileName & " : " & Mem)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.Write(" の方程式内に、" & vbCrLf & " ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(cou)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.Write(" 種類 [ ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(Ji)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" ] の変数が入っています。")
            HensuCheck = True
        End If

    End Function
    ''' <summary>
    ''' Reports unbalanced ( ) or [ ] and any character outside the accepted set, returning True if
    ''' either was found.
    ''' </summary>
    Function KigouCheck(Mem As String, Ch As String) As Boolean

        Dim Err As Boolean = False

        ' A bracket that never closes leaves no end to its term, and the answer can't be made.
        If Len(TransForm(Ch, "(", "", 1)) <> Len(TransForm(Ch, ")", "", 1)) Or
            Len(TransForm(Ch, "[", "", 1)) <> Len(TransForm(Ch, "]", "", 1)) Then
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.Write("  Error: ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(DataFileName & " : " & Mem)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" の方程式内に、" & vbCrLf & "括弧 ( ) [ ] が対になっていません。")
            Err = True
        End If
        ' Every accepted symbol, digit and letter is stripped in turn; whatever remains is a
        ' character outside the accepted set, and * isn't among the accepted ones.
        Ch = TransForm(Ch, "[", "", 1)
        Ch = TransForm(Ch, "]", "", 1)
        Ch = TransForm(Ch, "(", "", 1)
        Ch = TransForm(Ch, ")", "", 1)
        Ch = TransForm(Ch, "+", "", 1)
        Ch = TransForm(Ch, "-", "", 1)
        Ch = TransForm(Ch, "/", "", 1)
        Ch = TransForm(Ch, "=", "", 1)
        ' Digits and symbols are removed before the narrowing below, so only their half-width
        ' forms are accepted, while letters are removed after it, so capital and full-width
        ' letters pass.
        CheckOperatorNum(Ch)
        Ch = StrConv(Ch, VbStrConv.Narrow Or VbStrConv.Lowercase) ' 半角で小文字に変換
        CheckOperatorAlpha(Ch)
        ' Two spaces go between the leftover characters for display: #% is shown as #  %.
        Dim Index As Integer = Len(Ch)
        If Index > 0 Then
            For i As Integer = Index - 1 To 1 Step -1
                Ch = Left(Ch, i) & "  " & Right(Ch, Len(Ch) - i)
            Next
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.Write("  Error: ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(DataFileName & " : " & Mem)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.Write(" の方程式内に、" & vbCrLf & "仕様外の文字 [ ")
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.Write(Ch)
            Console.ForegroundColor = ConsoleColor.Magenta
            Console.WriteLine(" ] が入っています。")
            Err = True
        End If
        KigouCheck = Err

    End Function
    ''' <summary>
    ''' Solves a one-variable equation as a·x/b ± c/d = 0 and returns text such as x=3, x=-3/2, x=0,
    ''' T or N.
    ''' </summary>
    Function MakeAnswerLin(LExp As String, RExp As String) As String

        Dim mae, moto, BKK1, Kei1, Kei2, Fby, LKR, Kouyaku As Integer
        Dim IchiJo, UK, RKR, MH1, MH2, MT1, MT2 As String
        Dim MH3, MH4, LKK As String

        MH1 = "" : MH2 = "" : MH4 = "" : MH3 = "" : MT2 = "" : MT1 = ""
        IchiJo = CalkExpression("(" & ForIn(LExp) & ")-(" & ForIn(RExp) & ")")
        ' A collected one-variable result has at most one sign after its first character, so the
        ' sum of the two searches is that sign's position, or 0 when there's a single term.
        LKR = InStr(2, IchiJo, "+") + InStr(2, IchiJo, "-")
        If LKR > 0 Then
            RKR = Right(IchiJo, Len(IchiJo) - LKR + 1)
            UK = Left(IchiJo, LKR - 1)
        Else
            RKR = ""
            UK = IchiJo
        End If

        ' Each term goes to the constant slots (Kei2, Fby, sign MH3) when it has no letters, or to
        ' the variable slots (mae, moto, name MH4, sign MT2) otherwise, so 6=2x and 2x=6 are
        ' solved alike.
        BunsuBunkai(UK, MH1, Kei1, BKK1, MT1)
        If MH1 = "" Then Kei2 = Kei1 : Fby = BKK1 : MH3 = MT1 Else mae = Kei1 : moto = BKK1 : MH4 = MH1 : MT2 = MT1

        BunsuBunkai(RKR, MH2, Kei1, BKK1, MT1)
        If MH2 = "" Then Kei2 = Kei1 : Fby = BKK1 : MH3 = MT1 Else mae = Kei1 : moto = BKK1 : MH4 = MH2 : MT2 = MT1

        ' Equal names here mean no variable term is left: x+1=x+1 collects to 0 and gives T, while
        ' x+1=x+2 leaves -1 and gives N.
        If MH1 = MH2 Then
            If UK = "0" Then LKK = "T" Else LKK = "N"
        ElseIf Kei2 = 0 Then
            LKK = MH4 & "=0"
        Else
            ' x = −(c/d)/(a/b) = −(c·b)/(a·d), which is negative when both terms carry the same
            ' sign. For 4x+6, GCM(4,6)=2 gives Kei2=3 and Fby=2, and the answer is x=-3/2.
            If MH3 = MT2 Then MT1 = "-" Else MT1 = ""
            Kouyaku = GCM(mae * Fby, moto * Kei2)
            Kei2 = (Kei2 * moto) / Kouyaku
            Fby = (mae * Fby) / Kouyaku
            MH1 = MH4 & "=" & MT1 & Str(Kei2)
            LKK = TransForm(MH1, " ", "", 1)
            ' Str puts a space before positive numbers, so spaces are removed again, and a
            ' denominator of 1 is left out.
            If Fby > 1 Then
                MH1 = LKK & "/" & Str(Fby)
                LKK = TransForm(MH1, " ", "", 1)
            End If
        End If
        MakeAnswerLin = LKK

    End Function
    ''' <summary>
    ''' Splits one term such as -3x/4 into its sign Fugo, letters Moji, numerator Shi and
    ''' denominator Bo; the numerator comes back unsigned.
    ''' </summary>
    Sub BunsuBunkai(Kou As String, ByRef Moji As String, ByRef Shi As Integer, ByRef Bo As Integer, ByRef Fugo As String)

        Dim Slash As Integer
        If Left(Kou, 1) = "+" Or Left(Kou, 1) = "-" Then
            Fugo = Left(Kou, 1)
            Kou = Right(Kou, Len(Kou) - 1)
        Else
            Fugo = "+"
        End If
        ' A zero term has no letters and a value of 0/1.
        If Kou = "0" Then
            Shi = 0 : Bo = 1 : Moji = ""
            Exit Sub
        End If

        Slash = InStr(Kou, "/")
        ' Without a slash, the letters are whatever is left after removing the digits and the
        ' numerator is the text before them: 12x gives 12 and x, while x alone gives 1.
        If Slash = 0 Then
            Bo = 1 : Moji = Kou
            CheckOperatorNum(Moji)
            Shi = Val(Left(Kou, Len(Kou) - Len(Moji)))
            If Moji <> "" And Shi = 0 Then Shi = 1
        Else
            ' With a slash, the letters come from the part before it: 3x/4 gives 3, x and 4, and
            ' 5/2 gives 5 with no letters.
            Moji = Left(Kou, Slash - 1)
            Bo = Val(Right(Kou, Len(Kou) - Slash))
            CheckOperatorNum(Moji)
            Shi = Val(Left(Kou, Slash - Len(Moji) - 1))
        End If
        ' An empty term, such as a missing second term, counts as 0/1 with no letters.
        If Kou = "" And Moji = "" Then Shi = 0 : Bo = 1 : Exit Sub
        If Shi = 0 And Moji <> "" Then Shi = 1

    End Sub
#End Region

#Region "不等式 の依頼受くん"
    ''' <summary>
    ''' Shows the banner for inequalities, then shows a Form1 instance modally before the screen is
    ''' cleared.
    ''' </summary>
    Sub OpenningFuto()
        Dim DB As Object = New Form1
        System.Console.Title = "不等式 の 依頼 受 くん V1.00"
        Console.WriteLine()
        Console.WriteLine("  ○ ○ ○ ○ ○ ○ ○ ○ ○ ○ ○")
        Console.WriteLine(" ○                              ○")
        Console.WriteLine(" ○   不　等　式　解の制作　　   ○")
        Console.WriteLine("○                                ○")
        Console.WriteLine(" ○          2018.4   Ver 1.00   ○")
        Console.WriteLine(" ○                              ○")
        Console.Write("  ○ ○ ○ ○ ○ ○ ○ ○ ○ ○ ○")
        DB.showdialog()
        Console.BackgroundColor = ConsoleColor.Black
        Console.ForegroundColor = ConsoleColor.White
        Console.Clear()
    End Sub
    ''' <summary>
    ''' Solves lines of the form Mem,inequality,answer from DataFileName and writes them with new
    ''' answers; rem lines are copied, and lines without a relation or a comma-ended first field are
    ''' left out.
    ''' </summary>
    Sub FutoMain()
        Dim KSTKP, Ans, NFName As String
        Dim LKN, LUK, LUKEnd, LKB1, LUKNum, FutoNum1, FutoNum2 As Integer
        Dim ChkStrings, Mem, Exp1, Exp2, ExpKaki, FutoSine, FutoSamp As String

        OpenningFuto()
        Mem = ""
        Ans = ""
        LKN = InStrRev(DataFileName, IO.Path.DirectorySeparatorChar)
        NFName = Right(DataFileName, Len(DataFileName) - LKN)
        ' The old output is deleted because the writer below appends.
        IO.File.Delete(MyFolder_Val & "\F-ReMake " & NFName)
        KSTKP = MyFolder_Val & "\F-ReMake " & NFName
        WindowTitle(DataFileName)
        Dim srR As New IO.StreamReader(DataFileName, System.Text.Encoding.Default)
        Dim srW As New IO.StreamWriter(KSTKP, True, System.Text.Encoding.Default)
        Do Until srR.EndOfStream
            ChkStrings = srR.ReadLine()
            If StrConv(Left(ChkStrings, 3), VbStrConv.Narrow Or VbStrConv.Lowercase) = "rem" Then
                srW.WriteLine(ChkStrings)
            Else
                LKB1 = InStr(ChkStrings, ",")
                If LKB1 > 0 Then
                    Mem = Left(ChkStrings, LKB1 - 1)
                    ChkStrings = TransForm(Right(ChkStrings, Len(ChkStrings) - LKB1), " ", "", 1)
                    LKB1 = InStr(ChkStrings, ",")
                    ' LKB1 > 1 needs a non-empty inequality field before the next comma.
                    If LKB1 > 1 Then
                        Exp1 = Left(ChkStrings, LKB1 - 1)
                        ' One variable is allowed here, and any error ends the program after
                        ' Enter.
                        If FutoTest(Exp1, Mem) = True Or HensuCheck(Mem, Exp1, 1) = True Then
                            Console.ForegroundColor = ConsoleColor.Yellow
                            Console.Write(vbCrLf & "　上記を修正の後、再実行してください。　")
                            Console.ReadLine()
                            End
                        End If
                        ' Only an =, > or < before the first comma counts, so one in an old answer
                        ' is ignored.
                        LUK = InStr(ChkStrings, "=") : If LUK > LKB1 Then LUK = 0
                        FutoNum1 = InStr(ChkStrings, ">") : If FutoNum1 > LKB1 Then FutoNum1 = 0
                        FutoNum2 = InStr(ChkStrings, "<") : If FutoNum2 > LKB1 Then FutoNum2 = 0
                        ' Once FutoTest has passed, at most one of FutoNum1 and FutoNum2 is set,
                        ' so their sum is its position.
                        If FutoNum1 * FutoNum2 > 0 Then
                            LUKNum = Math.Min(FutoNum1, FutoNum2)
                        Else
                            LUKNum = FutoNum1 + FutoNum2
                        End If
                        ' A line with no < or > is no inequality, and is left out.
                        If LUKNum = 0 Then Continue Do

                        ' Without =, the relation is strict and is coded as full-width ＜ or ＞;
                        ' with =, it's ≦ or ≧, which MakeAnswerFuto and its helpers understand.
                        If LUK = 0 Then
                            If FutoNum2 > 0 Then
                                FutoSine = "＜"
                            Else
                                FutoSine = "＞"
                            End If
                            LUKEnd = LUKNum
                            ' FutoSamp keeps the relation text as the user wrote it, for the
                            ' rebuilt line.
                            FutoSamp = Mid(ChkStrings, LUKNum, LUKEnd - LUKNum + 1)
                        Else
                            If FutoNum2 > 0 Then
                                FutoSine = "≦"   '  8806
                            Else
                                FutoSine = "≧"   '  8807
                            End If
                            ' LUKNum and LUKEnd bracket the relation whichever order its two
                            ' characters are in. In 2x+1>=5 the > is at 5 and the = at 6, so
                            ' FutoSamp is >=, and => is handled the same way.
                            If LUK < LUKNum Then
                                LUKEnd = LUKNum : LUKNum = LUK
                            Else
                                LUKEnd = LUK
                            End If
                            FutoSamp = Mid(ChkStrings, LUKNum, LUKEnd - LUKNum + 1)
                        End If
                        LKB1 = InStr(ChkStrings, ",")
                        ' Exp1 is the text before the relation and Exp2 the text after it up to
                        ' the comma, so 2x+1>=5 gives 2x+1 and 5.
                        Exp1 = Left(ChkStrings, LUKNum - 1)
                        Exp2 = Mid(ChkStrings, LUKEnd + 1, LKB1 - LUKEnd - 1)
                        If Exp1 <> "" Or Exp2 <> "" Then
                            Ans = MakeAnswerFuto(Exp1, Exp2, FutoSine)
                        Else
                            Ans = "?"
                        End If
                        ' The line is rebuilt with the new answer; as in the other modes, each
                        ' result is followed by an empty line.
                        ExpKaki = Mem & "," & Exp1 & FutoSamp & Exp2 & "," & Ans & vbCrLf
                        Console.WriteLine(ExpKaki)
                        srW.WriteLine(ExpKaki)
                    End If
                End If
            End If
        Loop
        srW.Close()
        srR.Close()
    End Sub
    ''' <summary>
    ''' Checks the inequality text for more than one =, more than one &lt; or &gt; in total,
    ''' unbalanced brackets and stray characters, printing each error and returning True if any was
    ''' found.
    ''' </summary>
    Function FutoTest(Exp As String, Mem As String) As Boolean

        Dim MozisuHaf, i As Integer
        Dim Err As Boolean = False

        MozisuHaf = Len(Exp)    ' 半角文字数を求める
        Exp = TransForm(Exp, "=", "", 1)
        ' Each check compares lengths before and after removing the character: 2x<=3=1 loses two
        ' characters when = is removed, which counts as more than one.
        If MozisuHaf - 1 > Len(Exp) Then Call Errorhyoji(Mem, "等号 =  ", "が複数あります。") : Err = True
        MozisuHaf = Len(Exp)
        Exp = TransForm(Exp, "<", "", 1)
        Exp = TransForm(Exp, ">", "", 1)
        If MozisuHaf - 1 > Len(Exp) Then Call Errorhyoji(Mem, "不等号 > or < ", "が複数あります。") : Err = True
        If Len(TransForm(Exp, "(", "", 1)) <> Len(TransForm(Exp, ")", "", 1)) Or
            Len(TransForm(Exp, "[", "", 1)) <> Len(TransForm(Exp, "]", "", 1)) Then Call Errorhyoji(Mem, "括弧 ( ) [ ] ", "が対になっていません。") : Err = True
        Exp = TransForm(Exp, "[", "", 1)
        Exp = TransForm(Exp, "]", "", 1)
        Exp = TransForm(Exp, "(", "", 1)
        Exp = TransForm(Exp, ")", "", 1)
        Exp = TransForm(Exp, "+", "", 1)
        Exp = TransForm(Exp, "-", "", 1)
        Exp = TransForm(Exp, "/", "", 1)
        ' As in KigouCheck, digits and symbols are removed before narrowing and letters after it,
        ' so only half-width digits and symbols are accepted.
        CheckOperatorNum(Exp)
        Exp = StrConv(Exp, VbStrConv.Narrow Or VbStrConv.Lowercase) ' 半角で小文字に変換
        CheckOperatorAlpha(Exp)
        ' Each leftover character is followed by one space for display: #% is shown as # % .
        i = Len(Exp)
        If i > 0 Then
            Do While i <> 0
                Exp = Left(Exp, i) & " " & Right(Exp, Len(Exp) - i)
                i = i - 1
            Loop
            Call Errorhyoji(Mem, "使用できない文字 " & Exp, " が入っています。")
            Err = True
        End If
        FutoTest = Err

    End Function
    ''' <summary>
    ''' Prints a coloured error line naming the file and the problem label, then Kigo and Gensyo; it
    ''' only reports, and callers set their own error flag.
    ''' </summary>
    Sub Errorhyoji(Mem As String, Kigo As String, Gensyo As String)

        Console.ForegroundColor = ConsoleColor.Magenta
        Console.Write(vbCrLf & "  Error: ")
        Console.ForegroundColor = ConsoleColor.Yellow
        Console.Write(DataFileName & " : " & Mem)
        Console.ForegroundColor = ConsoleColor.Magenta
        Console.Write(" の不等式内に、" & vbCrLf & " ")
        Console.ForegroundColor = ConsoleColor.Yellow
        Console.Write(Kigo)
        Console.ForegroundColor = ConsoleColor.Magenta
        Console.WriteLine(Gensyo)

    End Sub
    ''' <summary>
    ''' Solves a·x/b ± c/d compared with 0 in the same way as MakeAnswerLin, and reverses the
    ''' relation when the x term is negative; returns text such as x&lt;3, T or N.
    ''' </summary>
    Function MakeAnswerFuto(LExp As String, RExp As String, Relation As String) As String

        Dim mae, moto, BKK1, Kei1, Kei2, Fby, LKR, Kouyaku As Integer
        Dim IchiJo, UK, RKR, MH1, MH2, MT1, MT2 As String
        Dim MH3, MH4, LKK As String

        MH1 = "" : MH2 = "" : MH4 = "" : MT2 = "" : MH3 = "" : MT1 = ""
        IchiJo = CalkExpression("(" & ForIn(LExp) & ")-(" & ForIn(RExp) & ")")
        Console.WriteLine("Exp = " & IchiJo)
        LKR = InStr(2, IchiJo, "+") + InStr(2, IchiJo, "-")
        If LKR > 0 Then
            RKR = Right(IchiJo, Len(IchiJo) - LKR + 1)
            UK = Left(IchiJo, LKR - 1)
        Else
            RKR = ""
            UK = IchiJo
        End If

        BunsuBunkai(UK, MH1, Kei1, BKK1, MT1)
        If MH1 = "" Then Kei2 = Kei1 : Fby = BKK1 : MH3 = MT1 Else mae = Kei1 : moto = BKK1 : MH4 = MH1 : MT2 = MT1

        BunsuBunkai(RKR, MH2, Kei1, BKK1, MT1)
        If MH2 = "" Then Kei2 = Kei1 : Fby = BKK1 : MH3 = MT1 Else mae = Kei1 : moto = BKK1 : MH4 = MH2 : MT2 = MT1

        If DispCalkRoadInner Then
            Console.WriteLine("le=" & UK & ": re=" & RKR & ": a=" & mae & ": b=" & moto & ": c=" & Kei2 & ": d=" & Fby & ": H=" & MH4 & ": PMH=" & MT2 & ": PMT=" & MH3 & ": PM=" & MT1)
            Console.WriteLine(LExp & Relation & RExp)
        End If

        LKK = ""
        ' With no variable left, the sign of the collected constant decides, so 5>2 collects to 3
        ' and gives T. Val stops at a slash, so a fraction is judged by its signed numerator.
        If MH4 = "" Then
            Select Case Relation
                Case "≧"   '  8807
                    If Val(IchiJo) >= 0 Then LKK = "T" Else LKK = "N"
                Case "＞"
                    If Val(IchiJo) > 0 Then LKK = "T" Else LKK = "N"
                Case "≦"   '  8806
                    If Val(IchiJo) <= 0 Then LKK = "T" Else LKK = "N"
                Case "＜"
                    If Val(IchiJo) < 0 Then LKK = "T" Else LKK = "N"
            End Select
        End If

        If LKK = "" Then
            ' With no constant, only the sign of the x term matters: -2x>0 reverses ＞ to ＜ and
            ' gives x<0.
            If Kei2 = 0 Then
                If MT2 = "-" Then Relation = HantenFutogo(Relation)
                LKK = MH4 & ModoshiFutogo(Relation) & "0"
            Else
                ' For -2x+6>0 the signs differ, so MT1 is empty and the ratio reduces to 3; the
                ' negative x term reverses ＞, giving x<3.
                If MH3 = MT2 Then MT1 = "-" Else MT1 = ""
                Kouyaku = GCM(mae * Fby, moto * Kei2)
                Kei2 = (Kei2 * moto) / Kouyaku
                Fby = (mae * Fby) / Kouyaku
                If MT2 = "-" Then Relation = HantenFutogo(Relation)
                MH1 = MH4 & ModoshiFutogo(Relation) & MT1 & Str(Kei2)
                LKK = TransForm(MH1, " ", "", 1)
                If Fby > 1 Then
                    MH1 = LKK & "/" & Str(Fby)
                    LKK = TransForm(MH1, " ", "", 1)
                End If
            End If
        End If
        MakeAnswerFuto = LKK

    End Function
    ''' <summary>
    ''' Reverses the direction of a coded relation and keeps its strictness; any other value gives
    ''' an empty string.
    ''' </summary>
    Function HantenFutogo(Futogo As String) As String

        Dim Kekka As String = ""
        Select Case Futogo
            Case "≦"
                Kekka = "≧"   ' 8807
            Case "≧"
                Kekka = "≦"   ' 8806
            Case "＜"
                Kekka = "＞"
            Case "＞"
                Kekka = "＜"
        End Select
        HantenFutogo = Kekka

    End Function
    ''' <summary>
    ''' Maps a coded relation to the ASCII text used in answers; any other value gives an empty
    ''' string.
    ''' </summary>
    Function ModoshiFutogo(Relation As String) As String

        Dim Kekka As String = ""
        Select Case Relation
            Case "≧"
                Kekka = ">="
            Case "≦"
                Kekka = "<="
            Case "＞"
                Kekka = ">"
            Case "＜"
                Kekka = "<"
        End Select
        ModoshiFutogo = Kekka

    End Function
#End Region

    ''' <summary>
    ''' Sets the console title to the bare file name, replacing the title set by the banner routine.
    ''' </summary>
    Sub WindowTitle(DataFileName As String)

        Dim Index As Integer

        Index = Len(DataFileName)
        ' The path needs a directory separator before its last character; the loop has no other exit.
        Do
            Index = Index - 1
        Loop Until Mid(DataFileName, Index, 1) = IO.Path.DirectorySeparatorChar
        ' Index stops on the last separator, so Right keeps only the text after it.
        DataFileName = Right(DataFileName, Len(DataFileName) - Index)
        Console.Title = "一元一次方程式　 問題 File [ " & DataFileName & " ]"

    End Sub

#Region "Main Part"
    ''' <summary>
    ''' Takes a sum in user notation and returns it expanded with like terms collected, e.g.
    ''' (x+1)-(3) becomes x-2.
    ''' </summary>
    Function CalkExpression(ss As String) As String

        ss = Trans_InnerForm(ss)  ' convert to InForm
        ss = Calk_Expression(ss)  ' Calculates the InForm
        ss = Trans_OuterForm(ss)  ' from InForm to OutForm
        CalkExpression = ss

    End Function
    Function Trans_InnerForm(ss As String) As String
        '   全角を半角英数字に 変換し、 不要な空白文字を削除する。

        ss = StrConv(ss, VbStrConv.Narrow Or VbStrConv.Lowercase) ' 半角で小文字に変換
        ' An empty input is returned as is, before any + prefix is added.
        If ss = "" Then Return ss
        ss = TransForm(ss, " ", "", 1)   ' 空白の 削除
        ' Empty brackets are replaced first, so no later step sees ().
        ss = KakkoKakko(ss)
        ' Runs of + collapse to one, e.g. +++ becomes +.
        ss = TransFormDouble(ss, "++", "+", 1)
        If Left(ss, 1) <> "+" Then ss = "+" & ss
        ' With the next step, every - from the third character on ends up with exactly one +
        ' before it, while a sign at the very start is left alone: +a+-b-c becomes +a+-b+-c.
        ss = TransForm(ss, "+-", "-", 3)
        ss = TransForm(ss, "-", "+-", 3)
        ' Brackets get an explicit coefficient: +( becomes +1(, -( becomes -1(, and a bracket
        ' opening right after another gets +1 too.
        ss = TransForm(ss, "+(", "+1(", 1)
        ss = TransForm(ss, "-(", "-1(", 2)
        ss = TransForm(ss, "((", "(+1(", 1)
        ' TransFormNum then puts + right after each (, so every term, inside brackets too, starts
        ' with a sign that the later splitting steps depend on.
        ss = TransFormNum(ss)
        ss = TransFormStr(ss)   '   「abc」を「1abc」に変換
        ' After these two steps every term and bracket coefficient carries a denominator, and
        ' divisors written after a ) are folded into the coefficient in front of it.
        ss = TransDenomi(ss)
        ss = TransDoubleDenomi(ss)
        Trans_InnerForm = ss

    End Function
    ''' <summary>
    ''' Like TransForm, but the next search starts at the last character of the replacement, so runs
    ''' collapse: +++ becomes +.
    ''' </summary>
    Function TransFormDouble(ss As String, Moto As String, Kae As String, si As Integer) As String
        '   ss の中の Moto が Kae に 変換する。

        Dim ImotoLen, ikaeLen As Integer

        ImotoLen = Len(Moto)
        ikaeLen = Len(Kae)
        Do
            Dim i As Integer = InStr(si, ss, Moto)
            If i = 0 Then Exit Do
            ss = Left(ss, i - 1) & Kae & Right(ss, Len(ss) - ImotoLen - i + 1)
            si = i - 1 + ikaeLen
        Loop While Len(ss) >= si
        TransFormDouble = ss

    End Function
    ''' <summary>
    ''' Inserts + after every ( not already followed by one, e.g. +1(2x becomes +1(+2x.
    ''' </summary>
    Function TransFormNum(ss As String) As String

        Dim i As Integer
        Dim Moji As String

        i = InStr(1, ss, "(")
        Do Until i = 0
            Moji = Mid(ss, i + 1, 1)
            If Moji <> "+" Then
                ss = Left(ss, i) & "+" & Right(ss, Len(ss) - i)
            End If
            i = InStr(i + 1, ss, "(")
        Loop
        TransFormNum = ss

    End Function
    ''' <summary>
    ''' After each +, a term that starts with a letter, or with - and then a letter, gets a 1
    ''' coefficient: +x becomes +1x and +-y becomes +-1y.
    ''' </summary>
    Function TransFormStr(ss As String) As String

        Dim i As Integer
        Dim Str1 As String

        i = InStr(1, ss, "+")
        Do Until i = 0
            Str1 = Mid(ss, i + 1, 1)
            If Char.IsLetter(Str1) = True Then
                ss = Left(ss, i) & "1" & Right(ss, Len(ss) - i)
            End If
            If Str1 = "-" And Char.IsLetter(Mid(ss, i + 2, 1)) = True Then
                ss = Left(ss, i + 1) & "1" & Right(ss, Len(ss) - i - 1)
            End If
            i = InStr(i + 1, ss, "+")
        Loop
        TransFormStr = ss

    End Function
    ''' <summary>
    ''' Works from the end of ss toward the front one term at a time, each term running from a + to
    ''' Lk_Gen, and gives each term a denominator through InForm_Ko: +1(+2x+1) becomes
    ''' +1/1(+2x/1+1/1).
    ''' </summary>
    Function TransDenomi(ss As String) As String

        Dim Moji, Kou As String
        Dim Lk_Gen, Lk As Integer

        Moji = ""
        Lk_Gen = Len(ss)  ' 文字列の長さ
        Do
            Lk = Lk_Gen - 1
            Do
                Moji = Mid(ss, Lk, 1)  '  文字列の中から ＋ の検索
                If Moji = "+" Then
                    Exit Do
                ElseIf Moji = ")" And Mid(ss, Lk + 1, 1) = "/" Then
                    Lk_Gen = Lk  ' 分母は 定まった。
                End If
                Lk = Lk - 1
            Loop Until Lk <= 1
            Kou = Mid(ss, Lk, Lk_Gen - Lk + 1)
            If Kou = "" Then Exit Do
            ss = Left(ss, Lk - 1) & InForm_Ko(Kou) & Right(ss, Len(ss) - Lk_Gen)
            Lk_Gen = Lk - 1
        Loop While Lk_Gen >= 1
        TransDenomi = ss

    End Function
    ''' <summary>
    ''' Gives one term a denominator: +1x becomes +1x/1, +1) becomes +1/1) and +1( becomes +1/1(,
    ''' the /1 going just before the bracket.
    ''' </summary>
    Function InForm_Ko(Ko As String) As String

        Dim S_haf As String
        Dim Lk As Integer

        S_haf = Ko
        Lk = InStr(1, S_haf, "/")
        If Lk > 0 Then
            ' A slash followed by a letter gets a 1 after it, so 3/x becomes 3/1x and the
            ' denominator has a number part.
            If Val(Mid(S_haf, Lk + 1, 1)) = 0 Then S_haf = Left(S_haf, Lk) & "1" & Right(S_haf, Len(S_haf) - Lk)
        Else
            Lk = InStr(1, S_haf, ")")
            If Lk = 0 Then Lk = InStr(1, S_haf, "(")
            If Lk = 0 Then
                S_haf = S_haf & "/1"
            Else
                S_haf = Left(S_haf, Lk - 1) & "/1" & Right(S_haf, Len(S_haf) - Lk + 1)
            End If
        End If
        InForm_Ko = S_haf

    End Function
    Function TransDoubleDenomi(ss As String) As String
        '  (aBCD/EFG)/HIJ  を  (aBCD)/(EFG HIJ) に変換 
        Dim Index, S_Lk, En, Lk, Maelink, KeisuMae, hok As Integer
        Dim PrevSs, Keisu, Jyosu, KeisuBunshi As String

        Do
            PrevSs = ss
            ' Each pass folds one bracket's trailing divisor into the denominator of the
            ' coefficient in front of the bracket and repeats until nothing changes:
            ' +1/1(+1x/1)/2+-3/1 becomes +1/2(+1x/1)+-3/1.
            S_Lk = InStr(ss, ")/")
            If S_Lk > 0 Then
                Index = InStr(S_Lk + 2, ss, ")")
                hok = InStr(S_Lk + 2, ss, "+")
                ' The divisor runs to the next ) or +, whichever comes first.
                If Index = 0 Or hok = 0 Then En = Index + hok Else En = Math.Min(Index, hok)
                Jyosu = Mid(ss, S_Lk + 2, En - S_Lk - 2)
                Lk = S_Lk - 1
                Maelink = -1
                ' The scan starts before the ) with depth -1 standing for it, so depth 0 is
                ' reached at the matching (; Lk ends one place before it.
                Do
                    Select Case Mid(ss, Lk, 1)
                        Case ")" : Maelink = Maelink - 1
                        Case "(" : Maelink = Maelink + 1
                    End Select
                    Lk = Lk - 1
                Loop Until Maelink = 0
                KeisuMae = Lk
                ' KeisuMae then walks back to the + that starts the bracket's coefficient.
                While Mid(ss, KeisuMae, 1) <> "+"
                    KeisuMae = KeisuMae - 1 : If KeisuMae = 0 Then Exit While
                End While
                Keisu = Mid(ss, KeisuMae, Lk - KeisuMae + 1)
                hok = InStr(Keisu, "/")
                If hok > 0 Then
                    KeisuBunshi = Left(Keisu, hok)
                    Index = Val(Right(Keisu, Len(Keisu) - hok))
                    Maelink = Val(Jyosu)
                    ' The coefficient's denominator is multiplied by the divisor's number and the
                    ' divisor text is dropped; Str's leading space is removed on the next line.
                    ss = Left(ss, KeisuMae - 1) & KeisuBunshi & Str(Index * Maelink) & Mid(ss, Lk + 1, S_Lk - Lk) & Right(ss, Len(ss) - En + 1)
                    ss = TransForm(ss, " ", "", 1)
                End If
            End If
        Loop Until ss = PrevSs
        TransDoubleDenomi = ss

    End Function
    Function KakkoKakko(ss As String) As String
        '   空かっこを抹消する。
        Dim start As Integer
        start = InStr(ss, "()")
        If ss = "()" Then
            ss = "0"
        Else
            Do While start <> 0
                ' Empty brackets right after a ) act as a divisor of 1, elsewhere as 0: (x)()
                ' becomes (x)/1 and 2+() becomes 2+0, and the loop repeats so (()) ends as (0).
                If start > 1 AndAlso Mid(ss, start - 1, 1) = ")" Then
                    ss = Left(ss, start - 1) & "/1" & Right(ss, Len(ss) - start - 1)
                Else
                    ss = Left(ss, start - 1) & "0" & Right(ss, Len(ss) - start - 1)
                End If
                start = InStr(ss, "()")
            Loop
        End If
        Return ss

    End Function
    ''' <summary>
    ''' Expects inner-form text from Trans_InnerForm: brackets are expanded first, then like terms
    ''' are collected.
    ''' </summary>
    Function Calk_Expression(ss As String) As String

        ss = Calk_Bunpai(ss)   ' 分配法則の適用
        ss = Calk_DouruiKou(ss)  ' 同類項の項
        Calk_Expression = ss

    End Function
    ''' <summary>
    ''' Expands brackets one group at a time, always at the first ), which closes a bracket with
    ''' nothing bracketed inside it, so nested groups are expanded from the inside out.
    ''' </summary>
    Function Calk_Bunpai(ss As String) As String
        ' 分配法則の適用
        Dim mae, ushiro As Integer

        mae = 1
        Do
            ushiro = InStr(mae, ss, ")")
            If ushiro = 0 Then GoTo dbend
            mae = ushiro
            Do
                mae = mae - 1
                ' Once the ( is found, the scan carries on back to the + that starts its
                ' coefficient, so the chunk handed to Bunpai is +c/d( ... ).
                If Mid(ss, mae, 1) = "(" Then
                    Do
                        If Mid(ss, mae, 1) = "+" Then GoTo ExitDO
                        mae = mae - 1
                    Loop
                End If
            Loop
' The chunk is replaced by its expanded terms; mae stays at the chunk's start, so the next search
' for ) resumes there.
ExitDO:     ss = Left(ss, mae - 1) & Bunpai(Mid(ss, mae, ushiro - mae + 1)) & Right(ss, Len(ss) - ushiro)
        Loop
dbend:  Return ss

    End Function
    ''' <summary>
    ''' Multiplies the coefficient in front of a bracket into each term inside it: +2/1(+3x/1+-1/1)
    ''' gives +6x/1+-2/1.
    ''' </summary>
    Function Bunpai(ss As String) As String

        Dim mae, ushiro, Len_Gen As Integer
        Dim SN1, SC1, BN1, BC1 As String
        Dim SN2, SC2, BN2, BC2 As String
        Dim Kekka As String

        SN1 = "" : SC1 = "" : BN1 = "" : BC1 = ""
        SN2 = "" : SC2 = "" : BN2 = "" : BC2 = ""

        ' Turning the closing ) into + lets every inner term, the last one included, end at a +.
        If Right(ss, 1) = ")" Then ss = Left(ss, Len(ss) - 1) & "+"
        Kekka = ""
        Len_Gen = Len(ss)
        mae = InStr(1, ss, "(") ' mae は (　)
        ' The text before ( is the coefficient; dropping its leading + leaves SN1 with just the
        ' number and its own sign, so +-1/1 gives -1.
        Bunkatsu(Left(ss, mae - 1), SN1, SC1, BN1, BC1)
        SN1 = Right(SN1, Len(SN1) - 1) '   +(   の 最初の +の取り除き
        ' Adding 2 skips the ( and the + that TransFormNum put after it.
        mae = mae + 2
        Do
            ushiro = InStr(mae, ss, "+")
            If ushiro = 0 Then Exit Do
            Bunkatsu(Mid(ss, mae, ushiro - mae), SN2, SC2, BN2, BC2)
            KeisuWarizan(SN1, BN1, SN2, BN2, SN2, BN2)
            HensuWarizan(SC1, BC1, SC2, BC2, SC2, BC2)
            Kekka = Kekka & "+" & SN2 & SC2 & "/" & BN2 & BC2
            mae = ushiro + 1
        Loop
        Bunpai = TransForm(Kekka, " ", "", 1)

    End Function
    ''' <summary>
    ''' Multiplies the fractions MN/MBN and SN/SBN, reduces the result and returns it in s and B
    ''' with the sign on the numerator: 2/3 times -3/4 gives -6/12, then -1 and 2.
    ''' </summary>
    Sub KeisuWarizan(MN As String, MBN As String, SN As String, SBN As String, ByRef s As String, ByRef B As String)

        Dim Bunbo, Bunshi As Integer
        Dim Kouyaku As Long
        ' Val returns Double, and storing a product that doesn't fit in Integer throws; the
        ' handler shows a message box and ends the program.
        Try
            Bunshi = Val(MN) * Val(SN)
            Bunbo = Val(MBN) * Val(SBN)
        Catch
            MsgBox("数が大きすぎます。" & vbCrLf & "終了します。", , "エラー報告")
            End
        End Try
        ' A zero numerator makes GCM return 1, so 0 passes through unreduced.
        Kouyaku = GCM(Math.Abs(Bunshi), Math.Abs(Bunbo))
        If Bunbo < 0 Then
            Bunshi = (-1 * Bunshi) / Kouyaku
        Else
            Bunshi = (Bunshi) / Kouyaku
        End If
        Bunbo = Math.Abs(Bunbo / Kouyaku)
        ' Str puts a space before a non-negative number; callers remove spaces afterwards.
        s = Str(Bunshi)
        B = Str(Bunbo)

    End Sub
    ''' <summary>
    ''' Greatest common divisor of the absolute values by repeated subtraction, e.g. GCM(12,18)
    ''' steps through 18−12=6 and 12−6=6 to give 6.
    ''' </summary>
    Function GCM(d As Long, e As Long) As Long

        Dim a, b, c As Long

        b = Math.Abs(d)
        c = Math.Abs(e)
        ' Either argument being 0 gives 1, so callers dividing by the result never divide by 0.
        If b = 0 Or c = 0 Then
            GCM = 1
        Else
            Do
                a = b
                b = c
                If a < b Then c = a : a = b : b = c
                c = a - b
            Loop Until a = b
            GCM = a
        End If

    End Function
    ''' <summary>
    ''' Multiplies the letter parts: the numerator letters are joined, the denominator letters are
    ''' joined, and each letter found on both sides is cancelled once per pair, so 1/y times xy
    ''' gives x over nothing.
    ''' </summary>
    Sub HensuWarizan(MC As String, MBC As String, SC As String, SBC As String, ByRef s As String, ByRef B As String)

        Dim Index, Kou As Integer

        s = MC & SC
        B = MBC & SBC
        For Kou = Len(B) To 1 Step -1
            Index = Len(s)
            While Index >= 1
                If Mid(s, Index, 1) = Mid(B, Kou, 1) Then
                    s = Left(s, Index - 1) & Right(s, Len(s) - Index)
                    Index = Len(s)   ' 次の文字の検索
                    B = Left(B, Kou - 1) & Right(B, Len(B) - Kou)
                    Kou = Len(B)    ' 次の文字の検索
                    If Index = 0 Or Kou = 0 Then Exit While
                    Continue While
                End If
                Index = Index - 1
            End While
        Next

    End Sub
    ''' <summary>
    ''' Splits an inner-form term like -3xy/2 into numerator number -3, numerator letters xy,
    ''' denominator number 2 and denominator letters, using the last slash; with no slash, or one
    ''' only at the first position, the denominator is +1 with no letters.
    ''' </summary>
    Sub Bunkatsu(ss As String, ByRef SN As String, ByRef SC As String, ByRef BN As String, ByRef BC As String)
        Dim Idx, Lng As Integer

        Lng = Len(ss)
        Idx = Lng
        Do
            Idx = Idx - 1
            If Mid(ss, Idx, 1) = "/" Then
                KeisuHensu(Right(ss, Lng - Idx), BN, BC)
                Exit Do
            End If
        Loop While Idx <> 1
        If Idx = 1 Then
            BN = "+1" : BC = ""
        Else
            ss = Left(ss, Idx - 1)
        End If
        KeisuHensu(ss, SN, SC)

    End Sub
    ''' <summary>
    ''' The number part runs to the last digit, so a sign and digits before the letters stay in n,
    ''' and the letters after it are sorted into C: -3yx gives -3 and xy. With no digit, n is empty
    ''' and everything goes to C.
    ''' </summary>
    Sub KeisuHensu(ss As String, ByRef n As String, ByRef C As String)

        Dim Idx, Lng As Integer

        Lng = Len(ss)
        Idx = Lng
        Do Until Idx = 0
            If IsNumeric(Mid(ss, Idx, 1)) = True Then
                Exit Do
            Else
                Idx = Idx - 1
            End If
        Loop
        n = Left(ss, Idx)
        C = MojiNarabiKae(Right(ss, Lng - Idx))

    End Sub
    ''' <summary>
    ''' Bubble sort by character code until a pass makes no swap, so yx and xy become the same key
    ''' when like terms are matched.
    ''' </summary>
    Function MojiNarabiKae(ss As String) As String

        Dim cou, i As Integer
        Dim nn, cn As String

        Do
            cou = 0
            For i = 1 To Len(ss) - 1
                nn = Mid(ss, i, 1)
                cn = Mid(ss, i + 1, 1)
                If Asc(nn) > Asc(cn) Then
                    ss = Left(ss, i - 1) & cn & nn & Right(ss, Len(ss) - i - 1)
                    cou = cou + 1
                End If
            Next i
        Loop Until cou = 0
        MojiNarabiKae = ss

    End Function
    ''' <summary>
    ''' Adds up like terms, those with the same numerator and denominator letters, in a table of up
    ''' to 100 rows, keeping the order in which each group first appears, and leaves out groups that
    ''' sum to zero.
    ''' </summary>
    Function Calk_DouruiKou(ss As String) As String

        Dim SN, SC, BN, BC As String
        Dim Lnk, ushiro As Integer
        Dim Bunshi As Long
        Dim HK(100, 4) As String
        SN = "" : SC = "" : BN = "" : BC = ""
        ' The trailing + lets the last term end at a + like the others; ss must begin with +,
        ' since the first term is read from after position 1.
        ss = ss & "+"
        For Lnk = 1 To 100
            HK(Lnk, 1) = "Null"
        Next
        Lnk = 1
        Do
            ushiro = InStr(Lnk + 1, ss, "+")
            If ushiro = 0 Then Exit Do
            ' Lnk points at the + before the term, and the term runs up to the next +.
            Bunkatsu(Mid(ss, Lnk + 1, ushiro - Lnk - 1), SN, SC, BN, BC)
            Lnk = 1
            Do
                ' The first "Null" row means no earlier term had these letter parts, so this term
                ' opens a new row.
                If HK(Lnk, 1) = "Null" Then
                    HK(Lnk, 1) = SN : HK(Lnk, 3) = BN
                    HK(Lnk, 2) = SC : HK(Lnk, 4) = BC
                    Exit Do
                End If
                If HK(Lnk, 2) = SC And HK(Lnk, 4) = BC Then
                    ' Adds a/b + c/d as (ad+cb)/(bd) and reduces the result. Example: 1/2 + 1/3
                    ' gives Bunshi=5 and Bunbo=6, so 5/6, while x/2 + x/2 gives 4/4, which reduces
                    ' to 1/1. A zero Bunshi makes GCM return 1, so the row keeps "0" and is dropped
                    ' when the result is rebuilt.
                    Bunshi = Val(SN) * Val(HK(Lnk, 3)) + Val(BN) * Val(HK(Lnk, 1))
                    Dim Bunbo As Long = Val(BN) * Val(HK(Lnk, 3))    ' 係数を 乗じる
                    Dim Kouyaku As Long = GCM(Math.Abs(Bunshi), Math.Abs(Bunbo))
                    HK(Lnk, 1) = TransForm(Str(Bunshi / Kouyaku), " ", "", 1)
                    HK(Lnk, 3) = TransForm(Str(Bunbo / Kouyaku), " ", "", 1)
                    Exit Do
                End If
                Lnk = Lnk + 1
            Loop
            ' Lnk was used as a row index inside the loop and is set back to the position of the +
            ' that ends this term.
            Lnk = ushiro
        Loop
        Lnk = 1
        ss = ""
        While HK(Lnk, 1) <> "Null"
            ' A group whose numerator summed to 0 is skipped; an expression where everything
            ' cancels comes out empty.
            If HK(Lnk, 1) <> "0" Then
                ss = ss & "+" & HK(Lnk, 1) & HK(Lnk, 2) & "/" & HK(Lnk, 3) & HK(Lnk, 4)
            End If
            Lnk = Lnk + 1
        End While
        Calk_DouruiKou = ss

    End Function
    ''' <summary>
    ''' Rebuilds user notation term by term: +1x/1+-2/1 becomes x-2.
    ''' </summary>
    Function Trans_OuterForm(ss As String) As String

        Dim back, ushiro, Buncou As Integer
        Dim ChkStrings, StOW As String

        StOW = ""
        Buncou = 0
        ss = ss & "+"
        back = InStr(1, ss, "+")
        Do
            ushiro = InStr(back + 1, ss, "+")
            If ushiro = 0 Then Exit Do
            If ushiro > 0 Then ushiro = ushiro - 1
            ChkStrings = Mid(ss, back, ushiro - back + 1)
            ' +- becomes a plain -, so negative terms show a single sign.
            If Left(ChkStrings, 2) = "+-" Then ChkStrings = Right(ChkStrings, Len(ChkStrings) - 1)
            Buncou = InStr(1, ChkStrings, "/")
            ' A coefficient of exactly 1 before a letter is dropped, so +1x becomes +x and -1x
            ' becomes -x, while +12x and +1/2 keep their digits because the third character is a
            ' digit or /.
            If Mid(ChkStrings, 2, 1) = "1" And Char.IsNumber(Mid(ChkStrings, 3, 1)) = False And Mid(ChkStrings, 3, 1) <> "/" Then
                ChkStrings = Left(ChkStrings, 1) & Right(ChkStrings, Len(ChkStrings) - 2)
            End If
            ' The /1 is removed only after the test above, so a constant +1/1 keeps its 1 and
            ' becomes +1.
            If Right(ChkStrings, 2) = "/1" Then
                ChkStrings = Left(ChkStrings, Len(ChkStrings) - 2)
            End If
            StOW = StOW & ChkStrings
            back = ushiro + 1
        Loop
        If Left(StOW, 1) = "+" Then StOW = Right(StOW, Len(StOW) - 1)
        ' An empty result, as when every term cancels, is written as 0.
        If StOW = "" Then StOW = "0"
        Trans_OuterForm = StOW

    End Function
    ''' <summary>
    ''' Replaces each occurrence of Moto at or after position i with Kae. The next search starts
    ''' just past the inserted Kae, so a Kae that contains Moto isn't replaced again:
    ''' TransForm("a-b", "-", "+-", 1) gives a+-b.
    ''' </summary>
    Function TransForm(ss As String, Moto As String, Kae As String, i As Integer) As String
        Dim Lk, j As Integer

        Lk = Len(Moto)
        j = Len(Kae)
        Dim n As Integer
        Do
            n = InStr(i, ss, Moto)
            If n = 0 Then Exit Do
            ss = Left(ss, n - 1) & Kae & Right(ss, Len(ss) - Lk - n + 1)
            i = n + j
        Loop While Len(ss) >= i
        TransForm = ss
    End Function
#End Region

#Region "Bunkai & keisan"
    ''' <summary>
    ''' Reads MainExp term by term and rewrites each fraction so that the divisor sits in a
    ''' coefficient before a bracket, the form Trans_InnerForm expects; plain terms and signs are
    ''' copied as they are, and bracket contents are rewritten recursively.
    ''' </summary>
    Function ForIn(MainExp As String) As String
        '   MainExp を演算子を付けないで 表す。
        Dim KKou, HafS, HKome, Lk, mae, ushiro, KokoMae, KokoUshiro As Integer
        Dim kah, kahs As String

        kahs = ""
        While MainExp <> ""
            KouIchiJohoZen(StrConv(MainExp, VbStrConv.Wide Or VbStrConv.Lowercase), mae, ushiro)
            ' A leading sign is taken as a piece of its own and copied alone; the rest of the term
            ' is read on the next pass.
            If mae = 0 Then
                kah = Left(MainExp, ushiro)
                MainExp = Right(MainExp, Len(MainExp) - ushiro)
            Else
                kah = Left(MainExp, mae)
                MainExp = Right(MainExp, Len(MainExp) - 1)
            End If
            ' A piece with no / needs no rewriting and is copied as is; setting kah to empty skips
            ' every later case.
            If InStr(kah, "/") = 0 Then
                If DispCalkRoadInner Then Console.WriteLine("((1)) ax+by :" & kah)
                kahs = kahs & kah
                kah = ""
            End If
            IchiJoHoZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), Lk, KKou, HafS, HKome)
            KawatoriZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), KokoMae, KokoUshiro)
            ' A single fraction with no round brackets: 3x/4 gives 3/4(x), x/4 gives 1/4(x), and a
            ' plain 3/4 is copied unchanged.
            If kah <> "" And Lk > 0 And HKome = 0 And KokoMae = KokoUshiro Then  '((2)) 項 a/b,ax/b,[a]x/b,[ax]/d
                If DispCalkRoadInner Then Console.WriteLine("((2)) a/b,ax/b,[a]x/b,[ax]/b" & vbCrLf & "Exp = " & kah)
                kah = TransForm(kah, "[", "", 1)
                kah = TransForm(kah, "]", "", 1)
                Dim WK As String = kah
                CheckOperatorNum(WK)
                If WK <> "/" Then
                    IchiJoHoZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), Lk, KKou, HafS, HKome)  ' 一次情報をset
                    Dim SNumY As String
                    ' SNumY is the number in front of the letters, or 1 when the term starts with
                    ' a letter.
                    If Left(kah, 1) = Left(WK, 1) Then SNumY = "1" Else SNumY = Left(kah, Lk - Len(WK))
                    kahs = kahs & SNumY & Right(kah, Len(kah) - Lk + 1) & "(" & Left(WK, Len(WK) - 1) & ")"
                Else
                    kahs = kahs & kah
                End If
                kah = ""
            End If
            ' [2](x+1)/3 loses its square brackets here and becomes 2(x+1)/3, which the next case
            ' handles.
            If kah <> "" And 0 < KKou And HafS + 1 = KokoMae And KokoUshiro + 1 = Lk Then  ' ((3<-2>)) 項 [a]( ～ )/b
                If DispCalkRoadInner Then Console.WriteLine("((3<-2>)) [a]( ～ )/b :Exp = " & kah)
                kah = Mid(kah, KKou + 1, HafS - KKou - 1) & Right(kah, Len(kah) - KokoMae + 1)
                IchiJoHoZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), Lk, KKou, HafS, HKome)  ' 一次情報をset
                KawatoriZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), KokoMae, KokoUshiro)
            End If
            ' 2(x+1)/3 is turned into 2[x+1]/3 so that the square-bracket case below can handle
            ' it.
            If kah <> "" And KKou = HafS And 0 < KokoMae And KokoUshiro + 1 = Lk Then  '  ((3<-1>)) a( ～ )/b
                If DispCalkRoadInner Then Console.WriteLine("((3<-1>)) a( ～ )/b :Exp = " & kah)
                kah = Left(kah, KokoMae - 1) & "[" & Mid(kah, KokoMae + 1, KokoUshiro - KokoMae - 1) & "]" & Right(kah, Len(kah) - KokoUshiro)
                IchiJoHoZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), Lk, KKou, HafS, HKome)  ' 一次情報をset
                KawatoriZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), KokoMae, KokoUshiro)
            End If
            ' [2x+1]/3 gives 1/3(2x+1). When text comes before the [, as in 2[x+1]/3, it's first
            ' wrapped into [2(x+1)]/3, so the result is 1/3(2(x+1)).
            If kah <> "" And 0 < KKou And KKou < HafS And HafS + 1 = Lk And (KokoMae = KokoUshiro Or KKou < KokoMae) Then '((3<0>)) [a]/b 
                If DispCalkRoadInner Then Console.WriteLine("((3<0>)) [ ～ ]/b :Exp = " & kah)
                If KKou > 1 Then
                    kah = "[" & Left(kah, KKou - 1) & "(" & ForIn(Mid(kah, KKou + 1, HafS - KKou - 1)) & ")]" & Right(kah, Len(kah) - HafS)
                    IchiJoHoZen(StrConv(kah, VbStrConv.Wide Or VbStrConv.Lowercase), Lk, KKou, HafS, HKome)  '  一次情報をset
                End If
                kahs = kahs & "1" & Right(kah, Len(kah) - Lk + 1) & "(" & ForIn(Mid(kah, KKou + 1, HafS - KKou - 1)) & ")"
                kah = ""
            End If
            ' A bracket that ends the term, as in 2(x/3+1), keeps the text up to ( and has its
            ' inside rewritten, giving 2(1/3(x)+1).
            If kah <> "" And 0 < KokoMae And KokoUshiro = Len(kah) Then '  (4) a( )の場合
                If DispCalkRoadInner Then Console.WriteLine("((4)) a( ～ ) :" & vbCrLf & "Exp = " & kah)
                kahs = kahs & Left(kah, KokoMae)
                kahs = kahs & ForIn(Mid(kah, KokoMae + 1, KokoUshiro - KokoMae - 1)) & ")"
                kah = ""
            End If
            ' A leading bracket followed by another, as in (1/2)(x+1), gives 1/2(x+1).
            If kah <> "" And KokoMae = 1 And Mid(kah, KokoUshiro + 1, 1) = "(" Then '  (6) (a/b)( )の場合
                If DispCalkRoadInner Then Console.WriteLine("((6)) (a/b)( ～ ) :" & vbCrLf & "Exp = " & kah)
                kahs = kahs & ForIn(Mid(kah, 2, KokoUshiro - 2)) & "(" & ForIn(Mid(kah, KokoUshiro + 2, Len(kah) - KokoUshiro - 2)) & ")"
                kah = ""
            End If
            ' Text that no case matched is never added to kahs; with DispCalkRoadInner on it's
            ' printed first.
            If kah <> "" And DispCalkRoadInner Then Console.WriteLine("内部式 未処理 : " & kah & " :") : kah = ""
        End While
        ForIn = kahs

    End Function
    ''' <summary>
    ''' Works on full-width text, so signs and brackets are matched in their wide forms. The
    ''' positions are applied to the unconverted string, so they line up only while the conversion
    ''' keeps the length. A sign counts as the end of a term only at bracket depth 0, and a
    ''' bracket left open runs the term to the end of the text.
    ''' </summary>
    Sub KouIchiJohoZen(Exp As String, ByRef mae As Integer, ByRef ushiro As Integer)

        Dim hokan As Integer = 0
        Dim Me6 As String = Left(Exp, 1)
        If Me6 = "＋" Or Me6 = "－" Then mae = 1 Else mae = 0  ' 符号の 有無
        Dim Index As Integer
        ' Starting the scan past a leading sign keeps that sign inside the term; ushiro is the
        ' term's length, e.g. 3 for the first term of +2x-1.
        If mae = 1 Then Index = 1 Else Index = 0
        Do
            Index = Index + 1
            Me6 = Mid(Exp, Index, 1)
            If Me6 = "（" Or Me6 = "［" Then hokan = hokan + 1
            If Me6 = "）" Or Me6 = "］" Then hokan = hokan - 1
        Loop Until (Me6 = "＋" Or Me6 = "－") And hokan = 0 Or Index > Len(Exp)
        ushiro = Index - 1

    End Sub
    ''' <summary>
    ''' Finds the first top-level round bracket pair in full-width text: iMmc is the position of its
    ''' opening bracket and iUmc that of the matching closing one. Both are 0 without an opening
    ''' bracket, iUmc stays 0 if it never closes, and square brackets aren't counted.
    ''' </summary>
    Sub KawatoriZen(Kou As String, ByRef iMmc As Integer, ByRef iUmc As Integer)
        Dim Cowntar, Index As Integer
        Dim Mojihen As String

        Cowntar = 0 : iMmc = 0 : iUmc = 0
        Index = InStr(Kou, "（")
        If Index = 0 Then Exit Sub

        For Index = 1 To Len(Kou)
            Mojihen = Mid(Kou, Index, 1)
            If Mojihen = "（" Then
                If Cowntar = 0 Then iMmc = Index
                Cowntar = Cowntar + 1
            End If
            If Mojihen = "）" Then
                Cowntar = Cowntar - 1
                If Cowntar = 0 Then iUmc = Index : Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Tracks only square-bracket depth: islash is the last slash outside square brackets, iMkc and
    ''' iUbc the last top-level square pair, and ipm the last sign inside square brackets; all are 0
    ''' when absent. A slash inside round brackets still counts as outside.
    ''' </summary>
    Sub IchiJoHoZen(Exp As String, ByRef islash As Integer, ByRef iMkc As Integer, ByRef iUbc As Integer, ByRef ipm As Integer)
        '項の　（）処理前の　スラッシュ位置、Ｍkc  Ｕbc

        Dim BNCH As String
        Dim Cowntar, Index As Integer

        Cowntar = 0 : islash = 0 : iMkc = 0 : iUbc = 0 : ipm = 0 : Cowntar = 0
        For Index = 1 To Len(Exp)
            BNCH = Mid(Exp, Index, 1)
            If (BNCH = "＋" Or BNCH = "－") And Cowntar > 0 Then ipm = Index
            If BNCH = "［" Then
                If Cowntar = 0 Then iMkc = Index
                Cowntar = Cowntar + 1
            End If
            If Cowntar = 0 And BNCH = "／" Then islash = Index
            If BNCH = "］" Then
                Cowntar = Cowntar - 1
                If Cowntar = 0 Then iUbc = Index
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns True when, after narrowing and lowercasing, anything other than digits, letters a to
    ''' z and + - * / ( ) [ ] is left; an empty input gives False.
    ''' </summary>
    Function CheckOperator(ss As String) As Boolean

        ss = StrConv(ss, VbStrConv.Narrow Or VbStrConv.Lowercase) ' 半角で小文字に変換
        CheckOperatorNum(ss)
        CheckOperatorAlpha(ss)
        CheckOperatorChar(ss)
        If ss = "" Then
            CheckOperator = False
        Else
            CheckOperator = True
        End If

    End Function
    ''' <summary>
    ''' Removes every half-width digit from ss in place.
    ''' </summary>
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
    ''' <summary>
    ''' Removes the lowercase half-width letters a to z in place, so callers narrow and lowercase
    ''' first.
    ''' </summary>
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
    ''' <summary>
    ''' Removes the operators and both kinds of half-width bracket in place.
    ''' </summary>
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
#End Region

End Module
