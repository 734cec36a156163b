using System.Configuration;

namespace BrataNia.Client.Sync.Configuration
{
    /// <summary>
    /// The clientSync section's frontend element. No setting of it is read yet; it keeps the section
    /// readable where a config file carries the element.
    /// </summary>
    public class FrontEnd : ConfigurationElement
    {
        public override bool IsReadOnly()
        {
            return false;
        }
    }
}
