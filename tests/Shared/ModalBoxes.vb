' For the host examples (031, 010): the user at the screen. A modal box the add-in shows (a message, a form) is read
' out and closed; a WinForms timer, so it ticks in the box's own message loop.
Public Module ModalBoxes

    Public Sub AnswerModalBoxes()
        Dim user As New Windows.Forms.Timer With {.Interval = 500}
        AddHandler user.Tick, Sub()
                                  For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.Modal).ToList()
                                      Console.Write($"[box '{f.Text}': {f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)}, closed] ")
                                      f.Close()
                                  Next
                              End Sub
        user.Start()
    End Sub

End Module
