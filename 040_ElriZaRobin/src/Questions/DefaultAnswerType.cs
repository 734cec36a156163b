/*
 * Whether a question's default answer is a static value or comes from a source.
 */
namespace ElriZa.Robin.Questions
{
    public enum DefaultAnswerType
    {
        Static,
        FromSource
    }
}
