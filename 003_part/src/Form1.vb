''' <summary>
''' Lets the user pick a text data file from myFolder and returns its full path in DataFileName. On
''' load, each ".txt" path is split by Devide_FileName and listed only if its short name starts with
''' DataFileTopFlag1 or DataFileTopFlag2. OK joins FolderName with the selected fName and closes.
''' ResultJudge decides the close: "OK" closes normally, "X" ends the program, and any other value
''' cancels.
''' </summary>
Public Class Form1
    Dim myFolder As String = MyFolder_Val
    Dim fName As String = ""
    Dim FolderName As String
    Dim ResultJudge As String


    Private Sub ListBox1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ListBox1.SelectedItem <> Nothing Then
            fName = ListBox1.SelectedItem
        End If
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Top = DB1Top
        Me.Left = DB1Left
        ListBox1.Items.Clear()
        ResultJudge = "X"
        Dim FNameDevided As String

        ' The loop reuses the field fName, and each split overwrites FolderName, so both keep the
        ' last ".txt" file's values until a selection changes fName; the folder is the same for
        ' every file because all of them come from myFolder.
        For Each fName In My.Computer.FileSystem.GetFiles(myFolder)
            If Microsoft.VisualBasic.Right(fName, 4) = ".txt" Then
                FNameDevided = Devide_FileName(fName, FolderName)
                If Microsoft.VisualBasic.Left(FNameDevided, 2) = DataFileTopFlag2 _
                        Or Microsoft.VisualBasic.Left(FNameDevided, 2) = DataFileTopFlag1 Then
                    ListBox1.Items.Add(FNameDevided)
                End If
            End If
        Next fName

    End Sub
    ''' <summary>
    ''' Splits at the last directory separator. For example, "C:\a\b.txt" gives "b.txt", and FolderName
    ''' gets "C:\a\" with its trailing separator. A name with no separator gives an empty folder and
    ''' the whole name.
    ''' </summary>
    Public Function Devide_FileName(ByVal FileName As String, ByRef FolderName As String) As String
        'パス名を構成要素に分割する  SocutXLSX.bas  3の17 ReDevide - パス文字列を分解する）を改造する
        Dim p1 As Integer
        Dim p2 As Integer
        Dim ShortName As String
        p1 = 0
        ' p2 keeps the previous separator position; for "C:\a\b.txt", p2 goes 0, 3, 5 and the loop
        ' stops when InStr returns 0, leaving Left 5 and Right 5.
        Do
            p2 = p1
            p1 = p1 + 1
            p1 = InStr(p1, FileName, IO.Path.DirectorySeparatorChar)
        Loop Until p1 = 0
        FolderName = Microsoft.VisualBasic.Left(FileName, p2)
        ShortName = Microsoft.VisualBasic.Right(FileName, Len(FileName) - p2)

        Return ShortName

    End Function

    Private Sub Form1_Closing(ByVal sender As Object, _
    ByVal e As System.ComponentModel.CancelEventArgs) _
    Handles Me.Closing

        ' "OK" falls through so the close goes ahead and the caller can read DataFileName.
        Select Case ResultJudge
            Case "OK"
            Case "X"
                End
            Case Else
                e.Cancel = True
        End Select
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If ListBox1.SelectedItem = Nothing Then
            MsgBox("問題ファイルを選んでから、[ 開く] ボタンを押してください" & vbNewLine & vbNewLine & " マウス か Tab-Keyと上下の矢印ボタン が使えます。", MsgBoxStyle.DefaultButton1, " お願い")
        Else
            ResultJudge = "OK"
            ' FolderName already ends with the directory separator, so none is added here.
            DataFileName = FolderName + fName
            Me.Close()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ResultJudge = "X"
        Console.WriteLine("See you Later !")
        End        '  ＦＯＲＭクローズしてから 終了させるとコードが実行されないので、このラインを移動できない。
    End Sub
    Private Sub SetTitle(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "　" + "解答を作成するファイルを選んでください"
    End Sub


End Class
