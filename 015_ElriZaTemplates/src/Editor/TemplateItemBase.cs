using System.Windows.Controls;

namespace ElriZa.Templates.Editor
{
    /// <summary>
    /// Template item (SingleValue or Table)
    /// </summary>
    public class TemplateItemBase
    {
        /// <summary>
        /// Most subclasses base equality on XPath rather than on Id.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Name of the item
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Name shown in tools ui (differs if SingleValue or Table)
        /// </summary>
        public virtual string DisplayName { get; }

        /// <summary>
        /// Xpath location within template xml
        /// </summary>
        public virtual string XPath { get; }

        /// <summary>
        /// Key for filtering mapped elements strictly by field types
        /// </summary>
        public virtual string TemplateFieldDataType { get; set; }

    }
}
