''' <summary>002_ConsoleApplication1: the display of a problem file, and the rules it rests on.</summary>
Public Class DisplayTests

    <Fact>
    Sub DisplayJobShowsEveryProblemInFractionLayoutThreeToAPage()
        ' Three Enters page through four problems at three to a page. The queued answer chooses
        ' R-p.txt in the picker.
        Dim out = Ui.Run(Sub()
                             Ui.Answer(Ui.Pick("R-p.txt"))
                             Display.Main()
                         End Sub, {"", "", ""},
                         {"R-p.txt", "1,x+y=3,x-y=1,(x,y)=(2,1)", "2,x+y=1,2x+2y=2,(x,y)=T",
                          "3,x+y=1,x+y=2,(x,y)=N", "4,x/2+y/3=2,2(x+y)=10,(x,y)=(2,3)"})
        Assert.Contains("[式設定] : x/2+y/3 = 2", out)
        ' A fraction takes three rows: numerators, then a bar with ＋, then denominators, with x
        ' shown as χ and digits full-width.
        Assert.Contains("　χ　ｙ   　" & vbLf & "　―＋― = ２   ・・・ [1]" & vbLf & "　２　３   　", out)
        Assert.Contains("[解答] : (x,y)=(2,3)", out)
        ' An answer of (x,y)=T is shown as T alone.
        Assert.Contains("[解答] : T", out)
        Assert.Contains("・・・[ 3 ]" & vbLf & vbLf & " Next Page ・・・[Enter] [ 4 ]", out)
        Assert.Contains("End   ・・・・・・・・・   Bye !!", out)
    End Sub

    <Fact>
    Sub ReadProblemSplitsSidesAndEndsATOrNAnswerAfterItsFifthField()
        ' An empty left side, as in "=2x", is stored as "0". ProblemExp is indexed by problem,
        ' equation and side.
        Ui.Run(Sub() Display.ReadProblem("R-p.txt"), {},
               {"R-p.txt", "1,x+y=3,=2x,(x,y)=(2,1)", "2,x+y=1,2x+2y=2,(x,y)=T"})
        Assert.Equal("1", Display.EachTitle(1))
        Assert.Equal({"x+y", "3", "0", "2x"}, {Display.ProblemExp(1, 1, 1), Display.ProblemExp(1, 1, 2),
                                             Display.ProblemExp(1, 2, 1), Display.ProblemExp(1, 2, 2)})
        Assert.Equal("(x,y)=(2,1)", Display.Answer(1))
        Assert.Equal("T", Display.Answer(2))
        Assert.Equal(2, Display.MaxShikiNo)
    End Sub

    <Fact>
    Sub JointHenSLaysFractionsOutInThreeRows()
        Dim shi = "", ka = "", bo = ""
        ' JointHenS returns 1 when the expression holds a fraction and 0 when it does not. A plain
        ' expression fills only the middle row, and a [2] coefficient stays in the numerator row
        ' before its bracket.
        Assert.Equal(1, Display.JointHenS("x/2+y/3", shi, ka, bo))
        Assert.Equal({"χ　ｙ", "―＋―", "２　３"}, {shi, ka, bo})
        shi = "" : ka = "" : bo = ""
        Assert.Equal(0, Display.JointHenS("2x+y", shi, ka, bo))
        Assert.Equal("２χ＋ｙ", ka)
        shi = "" : ka = "" : bo = ""
        Display.JointHenS("[2](x+y)/3", shi, ka, bo)
        Assert.Equal({"２( χ＋ｙ )", "――――――", "　　 ３ 　　"}, {shi, ka, bo})
    End Sub

    <Fact>
    Sub SyutudaiTestWarnsOnUnbalancedOrReversedBrackets()
        Dim results As New List(Of Boolean)
        ' The problem arrays are shared, so slots 99 and 98 are filled directly. SyutudaiTest
        ' returns False with a note for an open round bracket, or for [ and ( closed in reversed
        ' order.
        Display.ProblemExp(99, 1, 1) = "(x+y" : Display.ProblemExp(99, 1, 2) = "3"
        Display.ProblemExp(99, 2, 1) = "[(x+y])/2" : Display.ProblemExp(99, 2, 2) = "1"
        Display.ProblemExp(98, 1, 1) = "[x+y]/2" : Display.ProblemExp(98, 1, 2) = "3"
        Display.ProblemExp(98, 2, 1) = "2(x+y)" : Display.ProblemExp(98, 2, 2) = "1"
        Dim out = Ui.Run(Sub()
                             results.Add(Display.SyutudaiTest(99))
                             results.Add(Display.SyutudaiTest(98))
                         End Sub, {})
        Assert.Equal({False, True}, results)
        Assert.Contains("(x+y : 丸括弧 ( ) をチェックしてください。", out)
        Assert.Contains("[(x+y])/2 : 角括弧と丸括弧の順番を入替えてください。", out)
    End Sub
End Class
