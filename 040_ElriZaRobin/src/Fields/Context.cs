/*
 * Holds the current document, content-development flag and insert mode that the fields module
 * resolves as its shared context.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services;

namespace ElriZa.Robin.Fields
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set;}
        public InsertFieldsMode Mode { get; set; }
    }
}
