/*
 * Two enums for view and log settings, each value tagged with a Description attribute.
 */
using System.ComponentModel;

namespace RenteFen.Client.FrontView.Util
{
    enum ViewMode { [Description("Hide")]Hide, [Description("Show")]Show }
    enum LogMode { [Description("Simple")]Simple, [Description("Verbose")]Verbose }
}
