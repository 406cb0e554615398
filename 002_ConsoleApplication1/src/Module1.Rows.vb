' Builds the three text rows that print an expression with stacked fractions: Shi above, Ka on the
' main line and Bo below. Each PartsBunsu call appends to all three so they stay aligned, padding
' with full-width spaces where a row has nothing. StringLine draws the fraction bar and centers
' the shorter of numerator and denominator.
Partial Module Module1

    '*****************************************************
    '   式の関係情報　処理 モジュール
    '*****************************************************
    '   分数式を分子と分母を分離し　全体を小括弧で括る処理.
    Sub SeiShikiTsukuri(ByVal Exp As String, ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        PartsBunsu(Exp, Shi, Ka, Bo)
        Exp = ""
    End Sub
    Sub PartsBunsu(ByVal PKa As String, ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        Ka = Ka & PKa
        Shi = Shi & PadSpace("　", Len(PKa))
        Bo = Bo & PadSpace("　", Len(PKa))
    End Sub
    '   部分式への一行での分数式処理
    Sub PartsBunsu(ByVal PShi As String, ByVal PBo As String, ByRef Shi As String, ByRef Ka As String, ByRef Bo As String)
        ' StringLine must run before the appends, since it centers PShi or PBo through its ByRef
        ' parameters.
        Ka = Ka & StringLine(PShi, PBo)
        Shi = Shi & PShi
        Bo = Bo & PBo
    End Sub
    Function StringLine(ByRef ChS As String, ByRef ChB As String) As String
        Dim CLine As String
        Dim i, j As Integer
        Dim Yane As String
        Dim t, b As Integer, Spcnt As String
        Yane = "―"
        CLine = ""
        t = Len(ChS) : b = Len(ChB)
        For j = 1 To Math.Max(t, b)
            CLine = CLine & Yane
        Next
        i = Math.Abs(t - b)
        Spcnt = Fix(i / 2)                              '/// 注意の事 切り捨て.
        If t > b Then
            If (2 * Fix(i / 2)) < i Then                  ' 奇数と ならば，半角のスペースを入れる.
                ChB = " " & ChB & " "
            End If
            ChB = PadSpace("　", Spcnt) & ChB & PadSpace("　", Spcnt)
        End If
        If t < b Then
            If (2 * Fix(i / 2)) < i Then                     ' 奇数と ならば，半角のスペースを入れる.
                ChS = " " & ChS & " "
            End If
            ChS = PadSpace("　", Spcnt) & ChS & PadSpace("　", Spcnt)
        End If
        StringLine = CLine
    End Function

    '************************************************************************************
    '   ２ byte 文字数を求める．
    Function ZENBytes(ByVal Lk As String) As Integer
        Dim i As Integer, zencount As Integer, Moji As String
        zencount = 0
        ' Half-width "(", ")" and spaces count as half a character: "( x )" has length 5 and four
        ' such characters, giving 3. A result of 1.5 converts to the even Integer 2.
        For i = Len(Lk) To 1 Step -1
            If i <= Len(Lk) Then
                Moji = Microsoft.VisualBasic.Mid(Lk, i, 1)
                If Moji = "(" Or Moji = ")" Or Moji = " " Then
                    zencount = zencount + 1
                End If
            End If
        Next
        '               FULL <- (英 Len x 2 - zenkaku)
        ZENBytes = Len(Lk) - zencount / 2
    End Function
    '   詰め物　処理　行間の空白処理.
    Function PadSpace(ByVal Ch As String, ByVal n As Integer) As String
        Dim i As Integer
        Dim ss As String
        ss = ""
        For i = 1 To n
            ss = ss & Ch
        Next
        PadSpace = ss
    End Function


End Module
