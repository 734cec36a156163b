/*
 * Choices for a conditional field's value: a custom value, three tests, or Else.
 */
namespace ElriZa.Robin.ConditionalFields
{
    public enum ConditionalValueTypes
    {
        Custom,
        IsNotEqualTo,
        IsEmpty,
        IsNotEmpty,
        Else
    }
}
