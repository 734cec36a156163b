/*
 * Builds preview text for a conditional field from its condition mapping and description.
 */
namespace ElriZa.Robin.ConditionalFields
{
    using ElriZa.Content.Models;

    public interface IConditionalFieldPreviewService
    {
        string GetPreviewText(LeapValue conditionMapping, string description);
    }
}
