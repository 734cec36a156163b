/*
 * Carries the caller's document, content-development flag and insert mode. AutoMapper copies these
 * into the shared context.
 */
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services;

namespace ElriZa.Robin.Fields
{
    public class FieldsUserControlInput
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public InsertFieldsMode Mode { get; set; }
    }
}
