using ElriZa.Services.Contracts.Enums;
using Prism.Events;

namespace ElriZa.Robin.BookmarkFields
{
    /// <summary>
    /// Context for inserting bookmark fields in a given mode.
    /// </summary>
    public interface IContext
    {
        bool ContentDevelopmentEnabled { get; set; }
        InsertFieldsMode Mode { get; set; }
    }
}
