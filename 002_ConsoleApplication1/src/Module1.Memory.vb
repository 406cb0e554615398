' HozonExp stores both sides of row i as given and in ForIn's inner form, then prints them through
' Display.
Partial Module Module1

    Sub HozonExp(ByVal i As Integer, ByVal LeftExp As String, ByVal RightExp As String, ByVal LE As String, ByVal RE As String)
        MemLeftExp(i, 1) = LeftExp                      ' 外部式.
        MemRightExp(i, 1) = RightExp                      ' 外部式.
        LE = ForIn(LE)
        MemLeftExp(i, 2) = LE                        ' 内部式.
        RE = ForIn(RE)
        MemRightExp(i, 2) = RE                        ' 内部式.
        Display(i)
    End Sub
End Module
