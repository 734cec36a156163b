/*
 * Shared state for inserting fields: the document, the content-development flag and the insert
 * mode.
 */
using ElriZa.Services.Contracts.Enums;
using Prism.Events;
using ElriZa.Services;

namespace ElriZa.Robin.BookmarkFields
{
    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        bool ContentDevelopmentEnabled { get; set; }
        InsertFieldsMode Mode { get; set; }
    }
}
