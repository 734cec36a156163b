/*
 * Result of the add/edit dialog: whether it was confirmed and which item it produced.
 */
using ElriZa.Robin.Common.QuestionsList;

namespace ElriZa.Robin.Questions.AddEdit
{
    public class AddEditQuestionWindowOutput
    {
        public bool DialogResult { get; set; }
        public LeapAskModel EditedItem { get; set; }
    }
}
