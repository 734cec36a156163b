/*
 * Groups the inputs for a JSPaths user control: the content development and show-hidden flags,
 * insert mode, selected table, field and mapping, and document information.
 */
namespace ElriZa.Robin.Common.JSPaths
{
    using ElriZa.Content.Models;
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Contracts.Enums;

    public interface IJSPathUserControlInputContract
    {
        bool ContentDevelopmentEnabled { get; set; }

        InsertFieldsMode Mode { get; set; }

        string SelectedTableId { get; set; }

        string SelectedFieldId { get; set; }

        LeapValue SelectedMapping { get; set; }

        bool ShowHidden { get; set; }

        bool UseRenraRiaServices { get; set; }

        IRenmeNiaDocumentInfo DocumentInfo { get; set; }
    }
}
