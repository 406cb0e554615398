Public Class Dialog1

    Private myFolder As String = MyFolder_Val

    Private fName As String = ""
    Private FolderName As String
    Private ResultJudge As String  '  戻り値      OK    検索したい文字

    Public Sub New()

        ' この呼び出しは、コンポーネント デザイナーで必要です。
        InitializeComponent()

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles OK_Button.Click


        If ListBox1.SelectedItem = Nothing Then
            MsgBox(" 問題ファイル を選んでから、[ 開く] ボタンを押してください" & vbCrLf & vbCrLf & _
                   " マウス か [Tab] Keyと上下の矢印ボタン を使えます。", vbOKOnly, " お願い")

        Else
            ' This must be set before Me.Close, or the Closing handler sees "X" and ends the
            ' program.
            ResultJudge = "OK"    'OKと同じの場合
            DataFileName = FolderName & fName
            Me.Close()
        End If

    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, _
                          ByVal e As System.EventArgs) Handles Cancel_Button.Click

        ResultJudge = "X"    '他の場合
        Console.WriteLine("See you Later !")
        End

    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

        If ListBox1.SelectedItem <> Nothing Then
            fName = ListBox1.SelectedItem
        End If


    End Sub

    Private Sub Dialog1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Left = DB1Left
        Me.Top = DB1Top

        ListBox1.Items.Clear()

        ResultJudge = "X"    '初期化  この戻り値の条件 を満たしていない場合の値を設定する

        Dim fileInfo As String

        For Each fName In My.Computer.FileSystem.GetFiles( _
                            myFolder)
            ' The extension test is case-sensitive, unlike the prefix test below.
            If Strings.Right(fName, 4) = ".txt" Then

                fileInfo = Devide_FileName(fName, FolderName)   ' 問題ファイルは R- が先頭につくので 探知しています。
                If Strings.Left(fileInfo, 2) = "R-" Or Strings.Left(fileInfo, 2) = "r-" Then
                    ListBox1.Items.Add(fileInfo)
                End If

            End If
        Next
    End Sub


    ''' <summary>
    ''' KH ends at the last directory separator. For example, "C:\q\R-1.txt" gives KH=5, folder "C:\q\"
    ''' and name "R-1.txt". With no separator, the folder is "" and the whole string is returned.
    ''' </summary>
    Public Function Devide_FileName(ByVal FileName As String, ByRef FolderName As String) As String

        Dim Yen_Point As Integer
        Dim KH As Integer

        Yen_Point = 0
        Do
            KH = Yen_Point
            Yen_Point = Yen_Point + 1

            Yen_Point = InStr(Yen_Point, FileName, IO.Path.DirectorySeparatorChar)

        Loop Until Yen_Point = 0

        FolderName = Strings.Left(FileName, KH)
        Devide_FileName = Strings.Right(FileName, Len(FileName) - KH)

    End Function

    ''' <summary>
    ''' Closing is allowed only for "OK". "X", which Dialog1_Load sets as the default, ends the whole
    ''' program, so the title-bar close button also quits. Any other value keeps the dialog open.
    ''' </summary>
    Private Sub Dialog1_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Select Case ResultJudge
            Case "OK"                       ' 探知している文字と同じ
            Case "X"
                End

            Case Else
                e.Cancel = True      ' 閉じる処理をキャンセル

        End Select
    End Sub
    Private Sub SetTitle(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Text = "　連立方程式の 式表示試験をする問題を選択してください"

    End Sub

End Class
