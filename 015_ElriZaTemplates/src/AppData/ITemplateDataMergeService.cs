/*
 * Contract for combining an old and a new LeapTemplate into one.
 */
namespace ElriZa.Templates.AppData
{
    public interface ITemplateDataMergeService
    {
        LeapTemplate Merge(LeapTemplate oldTemplate, LeapTemplate newTemplate);
    }
}
