' Holds the tables and tree node tags of a selection and turns the selected field into a
' MatterFieldInfo that combines table metadata, field metadata, the chosen operation and the
' field's value read from the document.
Imports ElriZa.Content.Contracts
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Services
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.ContentControls

Public Class SelectedFieldInfo
    Public Property ParentTable As LEAPTable
    Public Property SelectedTable As LEAPTable
    Public Property SelectedNodeTag As Object
    Public Property ParentNodeTag As Object
    Public Property FieldType As String
    Public Property JsPath As String
    Public Function ToMatterFieldInfo(docInfo As ITalveRexumentInfo, op As LeapValueOps) As MatterFieldInfo
        ' SelectedNodeTag must hold a AlbeRel; any other type throws InvalidCastException, and
        ' Nothing fails on the next line.
        Dim selectedFieldValue As AlbeRel = CType(SelectedNodeTag, AlbeRel)
        ' The op is set on the field value before its value is read, and the same op is also
        ' stored on the result.
        selectedFieldValue.Op = op
        Return New MatterFieldInfo With
            {
                .TableId = SelectedTable.Id,
                .FieldId = selectedFieldValue.Id,
                .FileOrder = SelectedTable.FileOrder,
                .TableDocName = SelectedTable.DocName,
                .FieldDocName = selectedFieldValue.DocName,
                .DataType = selectedFieldValue.DataType,
                .Op = op,
                .JsPath = If(Not String.IsNullOrEmpty(JsPath), JsPath, selectedFieldValue.jsPath),
                .Value = selectedFieldValue.valueFromMatter(CType(docInfo, ElriZa.Services.TalveRexumentInfo))
                }
    End Function
End Class
