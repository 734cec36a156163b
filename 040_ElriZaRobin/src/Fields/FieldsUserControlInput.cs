using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.Fields
{
    /// <summary>
    /// Caller-supplied settings that are mapped onto IContext when the control is built.
    /// </summary>
    public class FieldsUserControlInput
    {
        public bool ContentDevelopmentEnabled { get; set; }
        public InsertFieldsMode Mode { get; set; }
    }
}
