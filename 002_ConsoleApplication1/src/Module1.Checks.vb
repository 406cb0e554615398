' Checks bracket balance in equation text and reports problems on the console. JigenKensaMaru and
' JigenKensaKaku scan a string from its last character to its first. They add one for each opening
' bracket and subtract one for each closing round or square bracket, and pass when the total is
' zero. ShikiKensa runs both counts and a search for "])/" on each side, prints each failure
' through ShikiKensaErrorHyoji, and returns True only when none failed. Display echoes stored rows
' when the debug flags are set.
Partial Module Module1
    '
    '   括弧処理　モジュール
    '*****************************************************

    Function JigenKensaMaru(ByVal Ch As String) As Boolean
        '********************************************************************
        '   任意の文字列内の 丸括弧 の数 が対となる例：(OK) ()(  )(  )(( ))
        '                                                NG)　)( (  (  (  
        Dim i As Integer                           ' Chの頭から最後までカウント
        Dim iMaruMoji As String                    ' 丸括弧の文字を配列化
        Dim sum As Integer                         ' 丸括弧の対が一致＝ 0
        i = Len(Ch)
        sum = 0
        ' While i stops once i reaches 0, so an empty string runs no steps and passes. Only the
        ' totals are compared, not their order: "(a)(b" sums to 1 and fails, while ")(" sums to 0
        ' and passes.
        While i
            iMaruMoji = Microsoft.VisualBasic.Mid(Ch, i, 1)     ' Ch内を後ろから １文字を選択
            If iMaruMoji = "(" Then                             ' 選択された文字が「(」なら
                sum = sum + 1
            End If
            If iMaruMoji = ")" Then                             ' 選択された文字が「)」なら
                sum = sum - 1
            End If
            i = i - 1
        End While
        If sum = 0 Then
            JigenKensaMaru = True
        Else
            JigenKensaMaru = False
        End If
    End Function
    Function JigenKensaKaku(ByVal Ch As String) As Boolean
        '********************************************************************
        '   任意の文字列内の 角括弧 の数 が対となる例：(OK) []()[  ]()[  []  ]
        '                                                NG)　)][    []    ]  ]
        Dim i As Integer                           ' Chの頭から最後までカウント
        Dim iKakuMoji As String                    ' 角括弧の文字を配列化
        Dim sum As Integer                         ' 角括弧の対が一致＝ 0
        i = Len(Ch)
        sum = 0
        ' Same backward count for square brackets: "[a]]" ends at -1 and fails, and "[]" ends at 0
        ' and passes.
        While i
            iKakuMoji = Microsoft.VisualBasic.Mid(Ch, i, 1)       ' Ch内を後ろから １文字を選択
            If iKakuMoji = "[" Then                               ' 選択された文字が「[」なら
                sum = sum + 1
            End If
            If iKakuMoji = "]" Then                               ' 選択された文字が「]」なら
                sum = sum - 1
            End If
            i = i - 1                                           ' カウント
        End While
        If sum = 0 Then
            JigenKensaKaku = True
        Else
            JigenKensaKaku = False
        End If
    End Function

    '******************************************************************
    Function ShikiKensa(ByVal LeftExp As String, ByVal RightExp As String, ByVal ShikiFlag As Integer) As Boolean
        Dim Memo As String
        Dim ShikiShitei As String
        Dim Shiki As String
        Dim ErrorNaiyo As String
        '       (a)括弧の数.
        Memo = ""
        ' Shiki stays empty only while every check passes. Each failure stores the failing side,
        ' and that side can't be empty because an empty side passes all checks. So the test at the
        ' end gives False after any failure.
        Shiki = "" : ShikiShitei = "" : ErrorNaiyo = ""
        If Not (JigenKensaMaru(LeftExp)) Then
            Memo = Memo & " 左辺"
            Shiki = LeftExp
            ErrorNaiyo = "  の ( ) に過不足が有ります。"
            ShikiKensaErrorHyoji(Memo, Shiki, ErrorNaiyo)
        End If

        If Not (JigenKensaMaru(RightExp)) Then
            Memo = Memo & " 右辺"
            Shiki = RightExp
            ErrorNaiyo = "  の ( ) に過不足が有ります。"
            ShikiKensaErrorHyoji(Memo, Shiki, ErrorNaiyo)
        End If
        If Not (JigenKensaKaku(LeftExp)) Then
            Memo = Memo & " 左辺"
            Shiki = LeftExp
            ErrorNaiyo = "  の [ ] に過不足が有ります。"
            ShikiKensaErrorHyoji(Memo, Shiki, ErrorNaiyo)
        End If
        If Not (JigenKensaKaku(RightExp)) Then
            Memo = Memo & " 右辺"
            Shiki = RightExp
            ErrorNaiyo = "  の [ ] に過不足が有ります。"
            ShikiKensaErrorHyoji(Memo, Shiki, ErrorNaiyo)
        End If
        ' Flags a fraction whose numerator closes a square pair and then a round pair right before
        ' the slash, as in "([x+y])/3".
        If InStr(LeftExp, "])/") > 0 Then
            Memo = Memo & " 左辺"
            Shiki = LeftExp
            ErrorNaiyo = "  の分数の 丸・角括弧の使い方が反対です。"
            ShikiKensaErrorHyoji(Memo, Shiki, ErrorNaiyo)
        End If
        If InStr(RightExp, "])/") > 0 Then
            Memo = Memo & " 右辺"
            Shiki = RightExp
            ErrorNaiyo = "  の分数の 丸・角括弧の使い方が反対です。"
            ShikiKensaErrorHyoji(Memo, Shiki, ErrorNaiyo)
        End If

        If Shiki = "" Then
            ShikiKensa = True
        Else
            ShikiKensa = False
        End If
    End Function
    ''' <summary>
    ''' The label and message are printed in green around the expression in white, and the console
    ''' is left green for the next output.
    ''' </summary>
    Sub ShikiKensaErrorHyoji(ByVal ShikiShitei As String, ByVal Shiki As String, ByVal ErrorNaiyo As String)
        Console.ForegroundColor = ConsoleColor.Green
        Console.Write(ShikiShitei & "「 ")
        Console.ForegroundColor = ConsoleColor.White
        Console.Write(Shiki)
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine(" 」" & ErrorNaiyo)
    End Sub

    ''' <summary>
    ''' Shows row i of the stored sides, where column 1 is the text as given and column 2 its ForIn
    ''' form. Nothing is printed unless DispExpresion or DispInnerExpresion is set, and the blank
    ''' line follows only when something was printed.
    ''' </summary>
    Sub Display(ByVal i As Integer)
        Console.ForegroundColor = ConsoleColor.Magenta
        If DispExpresion Then
            Console.WriteLine("MemLDisp  = " & MemLeftExp(i, 1) & "     MemRDisp  = " & MemRightExp(i, 1))
        End If
        If DispInnerExpresion Then
            Console.WriteLine("MemLInner = " & MemLeftExp(i, 2) & "     MemRInner = " & MemRightExp(i, 2))
        End If
        If DispExpresion Or DispInnerExpresion Then
            Console.WriteLine()
        End If
        Console.ForegroundColor = ConsoleColor.Green
    End Sub

End Module
