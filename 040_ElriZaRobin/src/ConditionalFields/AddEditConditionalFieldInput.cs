/*
 * Carries, as Prism dialog parameters, what an add-or-edit conditional field dialog needs:
 * document context, the current item, other fields' names and an action.
 */
using Prism.Services.Dialogs;
using System.Collections.Generic;

namespace ElriZa.Robin.ConditionalFields
{
    public class AddEditConditionalFieldInput : DialogParameters
    {
        public IContext CurrentDocumentContext { get; set; }
        public ConditionalFieldModel CurrentItem { get; set; }
        public List<string> OtherConditionalFieldsNames { get; set; }
        public string Action { get; set; }
    }
}
