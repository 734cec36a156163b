/*
 * Condition tests for questions; each Description repeats its member name exactly, unlike those in
 * BindingSource.
 */
namespace ElriZa.Robin.Questions
{
    using System.ComponentModel;

    public enum ConditionType
    {
        [Description("IsNotEqualTo")]
        IsNotEqualTo,

        [Description("IsEmpty")]
        IsEmpty,

        [Description("IsNotEmpty")]
        IsNotEmpty
    }
}
