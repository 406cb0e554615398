''' <summary>003_part: the answer files, and the rules they rest on.</summary>
Public Class AnswerTests

    ''' <summary>
    ''' Runs one answer job as Main runs it once the mode has set the file prefixes, picking the
    ''' problem file, and returns the answer file it wrote.
    ''' </summary>
    Private Shared Function AnswerJob(prefix As String, job As Action, problems As String(), answers As String) As String()
        ' The picker's answer is queued before the job starts, so the Idle handler is ready when
        ' the job's modal picker shows. The prefix is set in upper and lower case, so "R-" gives
        ' "R-" and "r-".
        Ui.Run(Sub()
                   Ui.Answer(Ui.Pick(problems(0)))
                   Part.DataFileTopFlag1 = prefix : Part.DataFileTopFlag2 = LCase(prefix)
                   job()
               End Sub, {}, problems)
        ' Run keeps its folder until the next Run, so the answer file can still be read here, with
        ' its blank lines dropped.
        Return Ui.Written(answers)
    End Function

    <Fact>
    Sub SystemsJobWritesRTreatAndCopiesRemLines()
        ' A problem line ending in an empty answer field, ",,", gets the solved pair there. The
        ' rem line passes through unchanged, and the file is named "R-Treat " plus the problem
        ' file's name.
        Assert.Equal({"1,x+y=3,x-y=1,(x,y)=(2,1)", "rem kept", "4,x/2+y/3=2,2(x+y)=10,(x,y)=(2,3)"},
                     AnswerJob("R-", AddressOf Part.RenrituMain,
                               {"R-q.txt", "1,x+y=3,x-y=1,,", "rem kept", "4,x/2+y/3=2,2(x+y)=10,,"}, "R-Treat R-q.txt"))
    End Sub

    <Fact>
    Sub LinearJobWritesLReMake()
        ' Problem 4 has an empty left side, taken as 0: 0 = 2x-4 gives x=2. Problem 2 shows a
        ' reduced fraction: x/2 = -1/3 gives x=-2/3.
        Assert.Equal({"1,2x+1=5,x=2", "2,x/2+1/3=0,x=-2/3", "3,3(x-1)=2x+4,x=7", "4,=2x-4,x=2"},
                     AnswerJob("L-", AddressOf Part.IchiGenMain,
                               {"L-lin.txt", "1,2x+1=5,", "2,x/2+1/3=0,", "3,3(x-1)=2x+4,", "4,=2x-4,"}, "L-ReMake L-lin.txt"))
    End Sub

    ''' <summary>
    ''' In problem 2, dividing -2x&gt;4 by -2 turns &gt; into &lt;, giving x&lt;-2.
    ''' </summary>
    <Fact>
    Sub InequalityJobWritesFReMake()
        ' An old answer's "=" is not the relation, and a line with no < or > is left out.
        Assert.Equal({"1,2x+1<=5,x<=2", "2,-2x>4,x<-2", "3,x/2+1/3<0,x<-2/3", "4,2x+1<5,x<2"},
                     AnswerJob("F-", AddressOf Part.FutoMain,
                               {"F-ineq.txt", "1,2x+1<=5,", "2,-2x>4,", "3,x/2+1/3<0,", "4,2x+1<5,x<=2", "5,2x+1=5,"}, "F-ReMake F-ineq.txt"))
    End Sub

    <Fact>
    Sub PickersSplitPathsAtTheSystemSeparator()
        ' Path.Combine uses the system separator, so the split is checked on whichever system runs
        ' the test. folder comes back through its argument with the trailing separator kept.
        Dim full = Path.Combine("q", "R-1.txt"), folder As String = Nothing
        Assert.Equal("R-1.txt", New 解答作成.Form1().Devide_FileName(full, folder))
        Assert.Equal("q" & Path.DirectorySeparatorChar, folder)
        Assert.Equal("R-1.txt", New ConsoleApplication1.Dialog1().Devide_FileName(full, folder))
        Assert.Equal("q" & Path.DirectorySeparatorChar, folder)
    End Sub

    ''' <summary>
    ''' Worked case: 4x-y=9 gives y=4x-9, so 2x+12x-27=1, x=2 and y=-1. T comes when the second
    ''' equation is twice the first, and N when the left sides match but the right sides differ.
    ''' </summary>
    <Theory>
    <InlineData("x+y", "3", "x-y", "1", "(x,y)=(2,1)")>
    <InlineData("2x+3y", "1", "4x-y", "9", "(x,y)=(2,-1)")>
    <InlineData("x+y", "1", "2x+2y", "2", "(x,y)=T")>
    <InlineData("x+y", "1", "x+y", "2", "(x,y)=N")>
    Sub MakeAnswerRenSolvesOrNamesTOrN(l1 As String, r1 As String, l2 As String, r2 As String, expected As String)
        Assert.Equal(expected, Ui.Quiet(Function() Part.MakeAnswerRen(l1, r1, l2, r2)))
    End Sub

    <Theory>
    <InlineData("2x+1", "5", "x=2")>
    <InlineData("x/2+1/3", "0", "x=-2/3")>
    <InlineData("3(x-1)", "2x+4", "x=7")>
    Sub MakeAnswerLinReducesTheSolution(l As String, r As String, expected As String)
        Assert.Equal(expected, Ui.Quiet(Function() Part.MakeAnswerLin(l, r)))
    End Sub

    ''' <summary>
    ''' The relation comes in full-width form and the answer uses ASCII, so ≦ becomes &lt;=.
    ''' </summary>
    <Theory>
    <InlineData("2x+1", "5", "≦", "x<=2")>
    <InlineData("-2x", "4", "＞", "x<-2")>
    Sub MakeAnswerFutoFlipsOnANegativeCoefficient(l As String, r As String, relation As String, expected As String)
        Assert.Equal(expected, Ui.Quiet(Function() Part.MakeAnswerFuto(l, r, relation)))
    End Sub

    ''' <summary>
    ''' "1,x+y=3,x-y=1," has three commas and fails, ",," makes four, and the two commas inside
    ''' (x,y)=(2,1) make five. A line starting with rem fails whatever its commas.
    ''' </summary>
    <Theory>
    <InlineData("rem 1,x+y=3,x-y=1,,", False)>
    <InlineData("1,x+y=3,x-y=1,", False)>
    <InlineData("1,x+y=3,x-y=1,,", True)>
    <InlineData("1,x+y=3,x-y=1,(x,y)=(2,1)", True)>
    Sub MondaiHanteiRenTakesFourOrFiveCommas(line As String, expected As Boolean)
        Assert.Equal(expected, Part.MondaiHanteiRen(line))
    End Sub

    <Fact>
    Sub BadInputIsReportedWithFileAndLine()
        Dim letters, signs, open, openIneq, clean As Boolean, mae, ushiro As Integer
        Part.DataFileName = "R-q.txt"
        Dim out = Ui.Run(Sub()
                             ' Each check returns True when it reports a fault: here three letters
                             ' against a limit of 2, and then a * outside the allowed characters.
                             letters = Part.HensuCheck("7", "x+y+z", 2)
                             signs = Part.KigouCheck("8", "2x*3=y")
                             open = Part.KigouCheck("10", "2(x+1=5")
                             openIneq = Part.FutoTest("2(x+1<5", "11")
                             clean = Part.HensuCheck("9", "2x+3y", 2) Or Part.KigouCheck("9", "[2](x+1)/3-y=0")
                         End Sub, {})
        Assert.True(letters)
        Assert.True(signs)
        Assert.True(open)
        Assert.True(openIneq)
        Assert.Contains("R-q.txt : 10 の方程式内に、" & vbLf & "括弧 ( ) [ ] が対になっていません。", out)
        ' A bracket left open runs the term to the end of the text.
        Part.KouIchiJohoZen("２（ｘ＋１", mae, ushiro)
        Assert.Equal(5, ushiro)
        Assert.False(clean)
        Assert.Contains("R-q.txt : 7 の方程式内に、", out)
        Assert.Contains("R-q.txt : 8 の方程式内に、", out)
        Assert.Contains("仕様外の文字 [ *", out)
        Assert.DoesNotContain(": 9", out)
    End Sub
End Class
