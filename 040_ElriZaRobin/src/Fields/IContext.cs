/*
 * Context for field insertion: current document, content development flag and insert mode, like
 * ExcelFields but holding a TalveRexumentInfo.
 */
namespace ElriZa.Robin.Fields
{
    using ElriZa.Services.Contracts.Enums;
    using ElriZa.Services;

    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        bool ContentDevelopmentEnabled { get; set; }

        InsertFieldsMode Mode { get; set; }
    }
}
