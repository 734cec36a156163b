/*
 * Plain settable implementation of IContext holding a window icon and two feature switches.
 */
using System.Drawing;

namespace ElriZa.Robin.InsertFieldsPane
{
    public class Context : IContext
    {
        public Icon WindowIcon { get; set; }

        public bool ContentDevelopmentEnabled { get; set; }

        public bool AutoTimeActivityEnabled { get; set; }
    }
}
