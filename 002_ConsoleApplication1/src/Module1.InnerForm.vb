' Rewrites one side of an equation into an inner calculation form, term by term, with TransForm
' and CheckOperatorNum as string helpers. Each loop pass of ForIn splits the next term off MainExp
' with KouIchiJohoZen. It then finds the slash, the outermost square group and the first round
' group with IchiJoHoZen and KawatoriZen. Those helpers match only full-width signs and brackets,
' so they read a wide lowercase copy while their positions cut the original text. Most rules
' append a rewritten term to the result and clear NewExp. Others reshape NewExp and refresh the
' positions so a later rule can take it, and bracketed insides are rewritten by calling ForIn
' recursively.
Partial Module Module1
    ' <計算過程の内部式>

    Function ForIn(ByVal MainExp As String) As String
        '************************************************************
        ' 計算用	内部式 処理
        Dim s_mae, m_mae, m_ushi, s_ushi As Integer
        Dim Slash As Integer
        Dim SyouKakko_mae, SyouKakko_ushi As Integer
        Dim MainKakko_mae, MainKakko_ushi As Integer
        Dim KyuKakko_mae, KyuKakko_ushi As Integer
        Dim KinouKakko_mae, KinouKakko_ushi As Integer
        Dim MainKinouKakko_mae, MainKinouKakko_ushi As Integer
        Dim KakkoPM As Integer

        Dim MojiTuyosaChange_Flag As Integer
        MojiTuyosaChange_Flag = 1

        Dim NewExp, NewExp_mae, NewExp_Ka, NewExp_Bo As String
        Dim SpExp, ss, Shi_Naibu, _
            MainExp_mae, MainExp_ushi As String

        ForIn = ""
        Do Until MainExp = ""
            ' A leading sign becomes a term of its own: for "-2x+y" the first pass takes just "-",
            ' and the next pass finds that "2x" ends before "+" (s_ushi 2).
            KouIchiJohoZen(Microsoft.VisualBasic.StrConv(MainExp, VbStrConv.Lowercase Or VbStrConv.Wide), s_mae, s_ushi)
            If s_mae = 0 Then
                NewExp = Microsoft.VisualBasic.Left(MainExp, s_ushi)                           ' ########　分割した　式の項
                MainExp = Microsoft.VisualBasic.Right(MainExp, Len(MainExp) - s_ushi)         ' ######## 　　　< 計算式における処理以外の項 >
            Else
                NewExp = Microsoft.VisualBasic.Left(MainExp, s_mae)            ' ######## 　式の項
                MainExp = Microsoft.VisualBasic.Right(MainExp, Len(MainExp) - 1)              ' ########　　　< 計算式における処理以外の項 >
            End If
            '       ((1))
            '    ----------------
            If InStr(NewExp, "/") = 0 Then                                ' Slash が NewExp内に　無い場合. 
                If DispCalkRoadInner Then Console.WriteLine("((1)) ax+by :" & NewExp)
                ForIn = ForIn & NewExp
                NewExp = "" : MojiTuyosaChange_Flag = 0
            End If
            ' This also runs when NewExp was just cleared; on empty text every position comes back
            ' 0, and each rule below also requires NewExp to be non-empty.
            IchiJoHoZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), Slash, MainKakko_mae, MainKakko_ushi, KakkoPM)
            KawatoriZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), KyuKakko_mae, KyuKakko_ushi)
            '       ((2))
            '    ----------------
            If NewExp <> "" And Slash > 0 And KakkoPM = 0 And KyuKakko_mae = KyuKakko_ushi Then
                If DispCalkRoadInner Then Console.WriteLine("((2)) a/b,ax/b,[a]x/b,[ax]/b" & vbCrLf & "Exp = " & NewExp)
                ' Reached by a fraction term with no round group and no sign inside square
                ' brackets, whose half-width square brackets are dropped here.
                NewExp = TransForm(NewExp, "[", "", 1)     ' 全体を 〔 〕に　したため．
                NewExp = TransForm(NewExp, "]", "", 1)

                ' Removing every digit leaves letters, signs and the slash: "2x/3" gives "x/",
                ' while "2/3" gives "/", a numeric fraction that is kept as written.
                ss = NewExp
                CheckOperatorNum(ss)                  '　数字が0行頭にある場合の処理
                If ss <> "/" Then
                    IchiJoHoZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), Slash, MainKakko_mae, MainKakko_ushi, KakkoPM)
                    ' A term that starts with a non-digit gets coefficient 1, so "x/3" becomes
                    ' "1/3(x)". Otherwise the digits before the letters are used: "2x/3" has its
                    ' slash at 3 and ss of length 2, so it becomes "2/3(x)".
                    If Microsoft.VisualBasic.Left(NewExp, 1) = Microsoft.VisualBasic.Left(ss, 1) Then
                        Shi_Naibu = "1"
                    Else
                        Shi_Naibu = Microsoft.VisualBasic.Left(NewExp, Slash - Len(ss))
                    End If
                    ForIn = ForIn _
                        & Shi_Naibu _
                            & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - Slash + 1) _
                            & "(" _
                            & Microsoft.VisualBasic.Left(ss, Len(ss) - 1) _
                            & ")"
                Else
                    ForIn = ForIn & NewExp
                End If

                NewExp = ""
            End If

            '** (7) *****
            '    ----------------
            If NewExp <> "" And 0 < MainKakko_mae And MainKakko_ushi + 1 = KyuKakko_mae And KyuKakko_ushi + 1 = Slash Then
                If DispCalkRoadInner Then Console.WriteLine("((3<-2>)) [a]( ～ )/b :Exp = " & NewExp)
                NewExp = Microsoft.VisualBasic.Mid(NewExp, MainKakko_mae + 1, MainKakko_ushi - MainKakko_mae - 1) _
                    & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - KyuKakko_mae + 1)
                IchiJoHoZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), Slash, MainKakko_mae, MainKakko_ushi, KakkoPM)
                KawatoriZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), KyuKakko_mae, KyuKakko_ushi)
            End If

            '** (7) *****
            '    ----------------
            If NewExp <> "" And MainKakko_mae = MainKakko_ushi And 0 < KyuKakko_mae And KyuKakko_ushi + 1 = Slash Then
                If DispCalkRoadInner Then Console.WriteLine("((3<-1>)) a( ～ )/b :Exp = " & NewExp)
                NewExp = Microsoft.VisualBasic.Left(NewExp, KyuKakko_mae - 1) _
                    & "[" _
                    & Microsoft.VisualBasic.Mid(NewExp, KyuKakko_mae + 1, KyuKakko_ushi - KyuKakko_mae - 1) _
                    & "]" _
                    & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - KyuKakko_ushi)
                IchiJoHoZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), Slash, MainKakko_mae, MainKakko_ushi, KakkoPM)
                KawatoriZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), KyuKakko_mae, KyuKakko_ushi)
            End If

            '** (6) *****
            '    ----------------
            If NewExp <> "" And 0 < MainKakko_mae And MainKakko_mae < MainKakko_ushi And MainKakko_ushi + 1 = Slash And (KyuKakko_mae = KyuKakko_ushi Or MainKakko_mae < KyuKakko_mae) Then
                If DispCalkRoadInner Then Console.WriteLine("((3<0>)) [ ～ ]/b :Exp = " & NewExp)
                If (MainKakko_mae > 1) Then
                    NewExp = "[" _
                        & Microsoft.VisualBasic.Left(NewExp, MainKakko_mae - 1) _
                        & "(" _
                        & ForIn(Microsoft.VisualBasic.Mid(NewExp, MainKakko_mae + 1, MainKakko_ushi - MainKakko_mae - 1)) _
                        & ")]" _
                        & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - MainKakko_ushi)
                    IchiJoHoZen(Microsoft.VisualBasic.StrConv(NewExp, VbStrConv.Lowercase Or VbStrConv.Wide), Slash, MainKakko_mae, MainKakko_ushi, KakkoPM)
                End If
                ForIn = ForIn _
                    & "1" _
                    & Microsoft.VisualBasic.Right(NewExp, Len(NewExp) - Slash + 1) _
                    & "(" _
                    & ForIn(Microsoft.VisualBasic.Mid(NewExp, MainKakko_mae + 1, MainKakko_ushi - MainKakko_mae - 1)) _
                    & ")"
                NewExp = ""
            End If

            '** (4) *****
            '    ----------------
            If NewExp <> "" And 0 < KyuKakko_mae And KyuKakko_ushi = Len(NewExp) Then
                If DispCalkRoadInner Then Console.WriteLine("((4)) a( ～ ) :" & vbCrLf & "Exp = " & NewExp)
                ForIn = ForIn & Microsoft.VisualBasic.Left(NewExp, KyuKakko_mae) _
                    & ForIn(Microsoft.VisualBasic.Mid(NewExp, KyuKakko_mae + 1, KyuKakko_ushi - KyuKakko_mae - 1)) _
                    & ")"
                NewExp = ""
            End If

            '** ( ) が 会った場合．(5) *****
            '    ----------------
            If NewExp <> "" And KyuKakko_mae = 1 And Microsoft.VisualBasic.Mid(NewExp, KyuKakko_ushi + 1, 1) = "(" Then
                If DispCalkRoadInner Then Console.WriteLine("((6)) (a/b)( ～ ) :" & vbCrLf & "Exp = " & NewExp)
                ForIn = ForIn _
                    & ForIn(Microsoft.VisualBasic.Mid(NewExp, 2, KyuKakko_ushi - 2)) _
                    & "(" _
                    & ForIn(Microsoft.VisualBasic.Mid(NewExp, KyuKakko_ushi + 2, Len(NewExp) - KyuKakko_ushi - 2)) _
                    & ")"
                NewExp = ""
            End If

            ' 未検出の式があれば　注意表示する.
            If NewExp <> "" And DispCalkRoadInner Then
                ' Any term no rule matched adds nothing to the result; it is reported only under
                ' DispCalkRoadInner, and the next pass overwrites NewExp in any case.
                Console.WriteLine("内部式 未処理 : " & NewExp & " :")
                NewExp = ""
            End If
        Loop
    End Function
    '   文字の置き換え.
    Function TransForm(ByVal ss As String, ByVal Moto As String, ByVal Kae As String, ByVal i As Integer) As String
        Dim j As Integer, k As Integer
        j = Len(Moto) : k = Len(Kae)
        ' Replaces each occurrence of Moto from position i on. The search resumes after the
        ' inserted text, so a Kae containing Moto is not replaced again. For ("a b c", " ", ""),
        ' the space at 2 gives "ab c" with i 2, the space at 3 gives "abc", and the next search
        ' finds none.
        Do
            Dim tmp As Integer
            tmp = InStr(i, ss, Moto)
            If tmp = 0 Then
                Exit Do
            Else
                ss = Microsoft.VisualBasic.Left(ss, tmp - 1) _
                            & Kae _
                            & Microsoft.VisualBasic.Right(ss, Len(ss) - j - tmp + 1)
                i = tmp + k
            End If
        Loop Until Len(ss) < i
        TransForm = ss
    End Function
    '   数字が 0 行頭にある場合の処理 
    '       ( 0 だけ or   0 項 + だけ ) in("/a","+a","-a")
    Sub CheckOperatorNum(ByRef ss As String)
        ' Deletes every digit 0 to 9 from ss in place, leaving letters, signs and slashes.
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
End Module
