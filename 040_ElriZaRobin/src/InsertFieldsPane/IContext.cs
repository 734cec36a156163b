/*
 * Context for the insert fields pane: window icon, plus content development and auto-time activity
 * flags.
 */
namespace ElriZa.Robin.InsertFieldsPane
{
    using System.Drawing;

    public interface IContext
    {
        Icon WindowIcon { get; set; }

        bool ContentDevelopmentEnabled { get; set; }

        bool AutoTimeActivityEnabled { get; set; }
    }
}
