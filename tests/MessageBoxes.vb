' A MsgBox under Xvfb is a modal window that nobody clicks: these run an action while a timer
' closes each message box that it opens and keeps the boxes' texts.
Friend Module MessageBoxes

    Friend Function TextsOfMessageBoxes(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    If field IsNot Nothing Then
                        texts.Add(CStr(field.GetValue(box)))
                        box.Close()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return texts
    End Function

    ' The text of the last message box that the action opened, or Nothing.
    Friend Function TextOfMessageBox(ByVal action As Action) As String
        Return TextsOfMessageBoxes(action).LastOrDefault()
    End Function

End Module
