using System.Globalization;
using System.Resources;

namespace ElriZa.Robin.Properties
{
    /// <summary>
    /// The dialogs' texts (Properties/Resources.resx), looked up by name through
    /// LocalisationUtils.
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager _resourceManager;

        internal static ResourceManager ResourceManager =>
            _resourceManager ?? (_resourceManager = new ResourceManager("ElriZa.Robin.Properties.Resources", typeof(Resources).Assembly));

        internal static CultureInfo Culture { get; set; }
    }
}
