<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a program's code in a folder of its own with scripted console input, and answers its
''' modal dialogs in turn, as a learner would.
''' </summary>
Module Ui
    Private Pending As New Queue(Of Action(Of Form))
    Private Folder As String

    ''' <summary>Each action answers the next dialog that shows, in order.</summary>
    Sub Answer(ParamArray actions() As Action(Of Form))
        Pending = New Queue(Of Action(Of Form))(actions)
        RemoveHandler Application.Idle, AddressOf OnIdle
        AddHandler Application.Idle, AddressOf OnIdle
    End Sub

    Private Sub OnIdle(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms
            If Pending.Count > 0 AndAlso f.Visible AndAlso f.Tag Is Nothing Then
                ' Tagged until it hides, so that a dialog still closing is not answered twice.
                f.Tag = "answered"
                AddHandler f.VisibleChanged, Sub() If Not f.Visible Then f.Tag = Nothing
                Pending.Dequeue()(f)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses a file in the picker and presses OK. A file that is not listed hides the picker
    ''' instead, which ends the run (the picker's Closing calls End) rather than waiting on its
    ''' message box.
    ''' </summary>
    Function Pick(fileName As String) As Action(Of Form)
        Return Sub(f)
                   Dim list = CType(f.Controls.Find("ListBox1", True)(0), ListBox)
                   If Not list.Items.Contains(fileName) Then
                       Console.Error.WriteLine("The picker does not list " & fileName)
                       f.Hide()
                       Return
                   End If
                   list.SelectedItem = fileName
                   CType(f.Controls.Find("OK_Button", True)(0), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Chooses an entry of 助さん's 依頼内容 list and presses OK.</summary>
    Function Choose(naiyo As String) As Action(Of Form)
        Return Sub(f)
                   CType(f.Controls.Find("IraiNaiyoComboBox", True)(0), ComboBox).SelectedItem = naiyo
                   CType(f.Controls.Find("OK_Button", True)(0), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Makes a fresh current folder holding the given files (name, lines), feeds the input lines
    ''' to the console, runs the code and returns what it printed, with line ends as "\n".
    ''' </summary>
    Function Run(code As Action, input As String(), ParamArray files As String()()) As String
        If Folder IsNot Nothing Then Directory.Delete(Folder, True)
        Folder = Path.Combine(Path.GetTempPath(), "algebra-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        For Each file In files
            IO.File.WriteAllLines(Path.Combine(Folder, file(0)), file.Skip(1).ToArray())
        Next
        Dim oldDir = Environment.CurrentDirectory, oldOut = Console.Out, oldIn = Console.In
        Dim out As New StringWriter()
        Environment.CurrentDirectory = Folder
        Console.SetOut(out)
        Console.SetIn(New StringReader(String.Join(vbLf, input) & vbLf))
        Try
            code()
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
            Environment.CurrentDirectory = oldDir
            Pending.Clear()
        End Try
        Return out.ToString().Replace(vbCrLf, vbLf)
    End Function

    ''' <summary>The value of a computation that prints as it goes, with its printing left out.</summary>
    Function Quiet(Of T)(compute As Func(Of T)) As T
        Dim result As T
        Run(Sub() result = compute(), {})
        Return result
    End Function

    ''' <summary>The non-empty lines of a file that the last Run left in its folder.</summary>
    Function Written(name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, name)).Where(Function(l) l <> "").ToArray()
    End Function
End Module
