Imports BrilaTro.Modules.Tools
Imports Xunit

Public Class TemplateProcessorTests

    <Fact>
    Public Sub TokensTakeTheModelsPropertyValues()
        Dim oModel = New With {.Name = "Ann Smith", .Matter = New With {.Number = "M-1"}}
        Assert.Equal("Dear Ann Smith (M-1)", New TemplateProcessor("[", "]").ProcessTemplate(oModel, "Dear [Name] ([Matter.Number])"))
    End Sub

    <Fact>
    Public Sub EachProcessorKeepsItsOwnDelimiters()
        Dim oModel = New With {.Name = "Ann Smith"}
        Dim oSquare As New TemplateProcessor("[", "]")
        Dim oBraces As New TemplateProcessor("{", "}")
        Assert.Equal("Dear Ann Smith", oSquare.ProcessTemplate(oModel, "Dear [Name]"))
        Assert.Equal("Dear Ann Smith", oBraces.ProcessTemplate(oModel, "Dear {Name}"))
    End Sub

    <Fact>
    Public Sub AdjacentTokensEachTakeTheirOwnValue()
        Dim oModel = New With {.First = "Ann", .Last = "Smith"}
        Assert.Equal("AnnSmith", New TemplateProcessor("[", "]").ProcessTemplate(oModel, "[First][Last]"))
    End Sub

End Class
