/*
 * Holds the current workbook, the content-development flag and the insertion mode, which the
 * fields control fills and its view model reads.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.ExcelFields
{
    public class Context : IContext
    {
        public ILeapWorkbookInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public InsertFieldsMode Mode { get; set; }
    }
}
