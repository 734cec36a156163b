Imports ElriZa.Services
Imports Xunit

<Collection("word")>
Public Class AddInTests

    Private ReadOnly _word As WordAddInFixture

    Public Sub New(word As WordAddInFixture)
        _word = word
    End Sub

    ''' <summary>Startup and ribbon load: the delayed start-up finishes, the ribbon is the add-in's, and its labels and
    ''' tooltips come from the add-in's resources.</summary>
    <Fact>
    Public Sub Startup_ActivatesTheAddInAndLabelsTheRibbonFromItsResources()
        Assert.True(JaltaNix.ThisAddIn.AddinActive)
        Assert.Same(_word.Host.Ribbon, JaltaNix.ThisAddIn.BrilaTroRibbon)
        Dim ribbon = _word.Host.Ribbon
        Assert.Equal("Save && Close", ribbon.RenmeNiaDocumentControl_btnSaveClose.Label)
        Assert.Equal("RenmeNia", ribbon.TabHome_grpRenmeNia.Label)
        Assert.Equal("Save the current document and create a new document version on the Matter.", ribbon.RenmeNiaDocumentControl_btnSave.SuperTip)
    End Sub

    ''' <summary>Start-up's add-in check: of the template add-ins installed as Word started, the LEAP03AUTOMATION one is
    ''' uninstalled and the other left installed, and AutoExec completes.</summary>
    <Fact>
    Public Sub Startup_UninstallsTheConflictingTemplateAddInAndCompletesAutoExec()
        Assert.True(BrilaTro.OfficeApplications.Word.Word.AutoExecHasFired)
        Dim installed = _word.Host.Application.AddIns.Cast(Of Microsoft.Office.Interop.Word.AddIn).ToDictionary(Function(a) a.Name, Function(a) a.Installed)
        Assert.False(installed("LEAP03AUTOMATION.dotm"))
        Assert.True(installed("Letterhead.dotm"))
    End Sub

    ''' <summary>Word's DocumentOpen: the add-in keeps the document (for reactivation) and tracks it as a document of no
    ''' matter.</summary>
    <Fact>
    Public Sub OpeningADocument_IsTrackedAsADocumentOfNoMatter()
        Dim document = _word.Host.Open(_word.MakeDocument("letter.xml"))
        Assert.Contains(JaltaNix.mWord2013Miscellaneous.g_oDocuments, Function(d) d.Equals(document))
        Assert.NotNull(NonTalveRexumentService.Instance.GetNonTalveRexument(document.FullName))
    End Sub

    ''' <summary>The field buttons on a document that is not a matter document leave it as it is.</summary>
    <Fact>
    Public Sub FieldButtons_OnADocumentOfNoMatter_LeaveItUnchanged()
        Dim document = _word.Host.Open(_word.MakeDocument("notes.xml"))
        Dim text = document.Content.Text
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnToggleFields")
        _word.Host.Click("RenmeNiaAdvancedFunctions_btnConvertFieldsToText")
        Assert.Equal(text, document.Content.Text)
        Assert.Equal(2, document.Fields.Count)
    End Sub

End Class
