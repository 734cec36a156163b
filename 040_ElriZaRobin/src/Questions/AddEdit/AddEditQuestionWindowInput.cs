/*
 * Dialog parameters for adding or editing a question, carried as typed properties. It holds the
 * target item, action, mode, insert position, parent group, the top-level tree and the document
 * context.
 */
using ElriZa.Robin.Common.QuestionsList;
using Prism.Services.Dialogs;
using System;
using System.Collections.ObjectModel;

namespace ElriZa.Robin.Questions.AddEdit
{
    public class AddEditQuestionWindowInput : DialogParameters
    {
        public LeapAskModel CurrentItem { get; set; }
        public string Action { get; set; }
        public string Mode { get; set; }
        public int NextIndex { get; set; }
        public LeapAskModel Group { get; set; }
        public ObservableCollection<LeapAskModel> Tree { get; set; }
        public IContext CurrentDocumentContext { get; set; }
    }
}
