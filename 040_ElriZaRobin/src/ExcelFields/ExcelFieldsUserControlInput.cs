/*
 * Carries the workbook, the content-development flag and the insertion mode, which the control
 * copies into the shared context by matching property names.
 */
using ElriZa.Robin.Common;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.ExcelFields
{
    public class ExcelFieldsUserControlInput : WindowInputBase
    {
        public ILeapWorkbookInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public InsertFieldsMode Mode { get; set; }
    }
}
