/*
 * Whether the question dialog works on a question or an answer; each Description matches its
 * member name.
 */
namespace ElriZa.Robin.Questions
{
    using System.ComponentModel;

    public enum QuestionDialogMode
    {
        [Description("Question")]
        Question,

        [Description("Answer")]
        Answer
    }
}
