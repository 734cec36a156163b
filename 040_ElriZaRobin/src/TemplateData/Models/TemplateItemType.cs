namespace ElriZa.Robin.TemplateData.Models
{
    /// <summary>
    /// What a node of the template data and e-notes trees stands for; the trees, their context
    /// menus and the icon converter branch on it.
    /// </summary>
    public enum TemplateItemType
    {
        Field,
        Table,
        Column,
        FieldGroup,
        Setting,
        Header,
        TemplateFieldText,
        SingleValue,
        SingleValueField,
        GroupedValue,
        TableData,
        TableCell,
        TableColumn,
        SingleColumn,
        MultiColumn,
        CustomField,
        CalcField,
        FluentText,
        FluentTable,
        FluentImage,
        FluentDynamicText,
        ENote,
        ENoteTable,
        ENoteIndex,
        ENoteText,
        EnoteTable,
        EnoteColumn,
        EnoteFieldAndIndex,
        RepeatingEnoteFieldAndIndex,
        EnoteExpanatoryNote,
        EnoteExpanatoryNotes,
        SingleEnote,
        ActiveEnote,
        ActiveEnotes
    }
}
