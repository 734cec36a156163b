/*
 * Lists where a mapping's value can come from, with a Description on each member whose text
 * differs from the member name.
 */
namespace ElriZa.Robin.Common.Mapping
{
    using System.ComponentModel;

    public enum BindingSource
    {
        [Description("None")]
        None = 0,

        [Description("Field")]
        LEAPJsPath = 1,

        [Description("Question")]
        LEAPAsk = 2, // Question

        [Description("Calculation")]
        LEAPFunction = 3, // Function

        [Description("Word App Template")]
        LEAPTemplateData = 4, // Template
    }
}
