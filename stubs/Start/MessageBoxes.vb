' The user's part, for the start and the tests: nobody can click a message box under Xvfb, so each one
' that the add-in shows is noted with its title and text (Mono's message box form) and closed as OK would.
Module MessageBoxes

    Function Answer(ByVal action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Using timer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                           shown.Add(box.Text & ": " & box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

End Module
