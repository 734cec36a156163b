
/*
 * Pairs a dialog's result flag with the conditional field item.
 */
namespace ElriZa.Robin.ConditionalFields
{
    public class AddEditConditionalFieldOutput
    {
        public bool DialogResult { get; set; }

        public ConditionalFieldModel CurrentItem { get; set; }
    }
}
