Imports BrilaTro.Modules.Tools
Imports Xunit

Public Class TemplateProcessorTests

    <Fact>
    Public Sub TokensTakeTheModelsPropertyValues()
        Dim oModel = New With {.Name = "Ann Smith", .Matter = New With {.Number = "M-1"}}
        Assert.Equal("Dear Ann Smith (M-1)", New TemplateProcessor("[", "]").ProcessTemplate(oModel, "Dear [Name] ([Matter.Number])"))
    End Sub

End Class
