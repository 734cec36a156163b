/*
 * Numbers content control kinds 0 to 4; the aliases reuse those values, so Text and Standard both
 * equal 0.
 */
namespace ElriZa.Services.ContentControls
{
    public enum ContentControlType
    {
        PlainText = 0,
        CheckBox = 1,
        RichText = 2,
        Picture = 3,
        Dropdown = 4,
        // Names the callers use
        Text = PlainText, Standard = PlainText, Checkbox = CheckBox
    }
}
