/*
 * Context for inserting fields into an Excel workbook: the current workbook, the content
 * development flag and the insert mode.
 */
namespace ElriZa.Robin.ExcelFields
{
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Contracts.Enums;

    public interface IContext
    {
        ILeapWorkbookInfo CurrentDocument { get; set; }

        bool ContentDevelopmentEnabled { get; set; }

        InsertFieldsMode Mode { get; set; }
    }
}
