' For the host examples (031, 010) and the tests of 031 and 007: the user at the screen. Each modal box the add-in shows (a message, a
' form) is handed to answer, by default read out and closed; a WinForms timer, so it ticks in the box's own message loop.
Public Module ModalBoxes

    Public Function AnswerModalBoxes(Optional answer As Action(Of Windows.Forms.Form) = Nothing) As Windows.Forms.Timer
        If answer Is Nothing Then answer = Sub(f)
                                               Console.Write($"[box '{f.Text}': {MessageOf(f)}, closed] ")
                                               f.Close()
                                           End Sub
        Dim user As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler user.Tick, Sub()
                                  For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.Modal).ToList()
                                      answer(f)
                                  Next
                              End Sub
        user.Start()
        Return user
    End Function

    ''' <summary>The message a message box shows (Mono's MessageBox form keeps it in a field), Nothing for another form.</summary>
    Public Function MessageOf(box As Windows.Forms.Form) As String
        Return CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(box))
    End Function

End Module
