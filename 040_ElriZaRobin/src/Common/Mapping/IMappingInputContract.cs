/*
 * Adds content-development and show-hidden flags to the Mapping namespace's IContext.
 */
namespace ElriZa.Robin.Common.Mapping
{
    using ElriZa.Robin.Mapping;

    public interface IMappingInputContract : IContext
    {
        bool ContentDevelopmentEnabled { get; set; }

        bool ShowHidden { get; set; }
    }
}
