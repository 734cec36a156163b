/*
 * Loads table-list XML and checks a table's version against the list entry.
 */
using System.Xml.Linq;

namespace ElriZa.Services.Contracts
{
	public interface ITableListXMLService
	{
		XElement GetTableListXML(bool ContentDevelopmentEnabled);
		bool VersionIsUpToDate(XElement TableXml, XElement ListTableXml, bool ContentDevelopmentEnabled = true);
	}
}
