/*
 * Property bag implementing the JS path control's input contract: insert mode, selected table and
 * field ids, selected mapping, flags and document info. It holds no logic of its own.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.Common.JSPaths
{
    public class JSPathUserControlInputContract : IJSPathUserControlInputContract
    {
        public bool ContentDevelopmentEnabled { get; set; }

        public InsertFieldsMode Mode { get; set; }

        public string SelectedTableId { get; set; }

        public string SelectedFieldId { get; set; }

        public Content.Models.LeapValue SelectedMapping { get; set; }

        public bool ShowHidden { get; set; }

        public bool UseRenraRiaServices { get; set; }

        public IRenmeNiaDocumentInfo DocumentInfo { get; set; }

    }
}
