/*
 * Converts a generic list or a string dictionary into an XElement under a root element named by
 * the caller. The list form also takes a per-item element name.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Services.Contracts
{
	public interface IXMLHelperService
	{
		XElement ConvertListToXElement<T>(List<T> list, string rootElementName, string elementName);
		XElement ConvertDictionaryToXElement(string rootElementName, Dictionary<string, string> substitutionDetails);
	}
}
