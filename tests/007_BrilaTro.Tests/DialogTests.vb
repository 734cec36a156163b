Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The dialogs as the user works them: the recipient picker puts an address in the box the user chose, and the
''' parameter dialog tells the user what is missing. Events are raised as Windows raises them.
''' </summary>
Public Class DialogTests

    <Fact>
    Public Sub TheRecipientPickerPutsAContactInTheBoxTheUserChose()
        Using form As New fSelectContacts()
            Assert.NotEqual(IntPtr.Zero, form.lvObjContacts.Handle)
            Dim contact = form.lvObjContacts.Items.Add("Ann Lee")
            contact.SubItems.Add("ann.lee@example.com")
            contact.Selected = True
            Assert.Equal(1, form.lvObjContacts.SelectedItems.Count)

            ' Into the Bcc box, then a double click on the contact.
            Raise(form.txtBcc, "OnEnter", EventArgs.Empty)
            Raise(form.lvObjContacts, "OnDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 10, 10, 0))
            Assert.Equal("ann.lee@example.com", form.txtBcc.Text)

            ' The Cc button pressed from the keyboard.
            Raise(form.btnCC, "OnClick", EventArgs.Empty)
            Assert.Equal("ann.lee@example.com", form.txtCc.Text)
            Assert.Equal("", form.txtTo.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OkOnAParameterWithoutANameTellsTheUserWhatIsMissing()
        Dim messages As New StringWriter()
        Dim listener As New TextWriterTraceListener(messages)
        Trace.Listeners.Add(listener)
        Try
            Using form As New fParameter(New InsertPaneSettings(), New ElriZa.Content.Models.LeapFunctionParameter() With {.DefaultValue = New ElriZa.Content.Models.LeapValue()})
                Raise(form.btnOK, "OnClick", EventArgs.Empty)
                Assert.Equal(DialogResult.None, form.DialogResult)
            End Using
            listener.Flush()
            ' The message shown to the user (the trace where no box can be shown), not the log's.
            Assert.Contains(BrilaTro.My.AutomationSettings.ApplicationName & ": Name is required", messages.ToString())
        Finally
            Trace.Listeners.Remove(listener)
        End Try
    End Sub

    Private Shared Sub Raise(control As Control, method As String, e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {e})
    End Sub

End Class
