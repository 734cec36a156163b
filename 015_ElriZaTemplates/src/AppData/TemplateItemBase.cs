/*
 * Shared Id, Name and DataType for template items; DisplayName and XPath are read-only and
 * supplied by each subclass.
 */
namespace ElriZa.Templates.AppData
{
	public class TemplateItemBase
	{
		public string Id { get; set; }

		public string Name { get; set; }

		public virtual string DisplayName { get; }

		public virtual string XPath { get; }

		public virtual string DataType { get; set; }
	}
}
