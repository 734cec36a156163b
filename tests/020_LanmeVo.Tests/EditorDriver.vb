''' <summary>
''' Acts on the table editor once it is on screen, as a user would, from a timer running in its modal loop.
''' </summary>
Friend Module EditorDriver
    Public Sub OnEditorShown(ByVal oAct As Action(Of Control))
        Dim oTimer As New Timer With {.Interval = 200}
        AddHandler oTimer.Tick,
            Sub()
                Dim oEditor As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = "fTableEditor" AndAlso f.Visible)
                If oEditor Is Nothing Then Exit Sub
                oTimer.Stop()
                oAct(CType(oEditor.Controls.Find("tabSections", True)(0), TabControl).SelectedTab)
                CType(oEditor.Controls.Find("cmdOK", True)(0), Button).PerformClick()
            End Sub
        oTimer.Start()
    End Sub

    Public Function Find(Of T As Control)(ByVal oWithin As Control, ByVal sName As String) As T
        Return CType(oWithin.Controls.Find(sName, True)(0), T)
    End Function
End Module
