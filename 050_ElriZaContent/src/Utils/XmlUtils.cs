/*
 * Merges a flat set of child elements into an existing element, and tests whether a path names an
 * API table.
 */
using System;
using System.Xml.Linq;

namespace ElriZa.Content.Utils
{
    public static class XmlUtils
    {
        /// <summary>
        /// Changes currentXml in place and returns it. Each updated child overwrites the text of
        /// the first direct child with the same name, or is added as a copy. Setting Value replaces
        /// any nested elements of the match with plain text.
        /// </summary>
        public static XElement MergeXml(XElement currentXml, XElement updatedXml)
        {
            foreach (var updated in updatedXml.Elements())
            {
                var match = currentXml.Element(updated.Name);
                if (match != null)
                {
                    match.Value = updated.Value;
                }
                else
                {
                    currentXml.Add(new XElement(updated));
                }
            }
            return currentXml;
        }

        /// <summary>
        /// Case-insensitive prefix test. "ApiTable/x" gives true, and "data/apitable" gives false.
        /// </summary>
        public static bool IsPathApiTable(string jsPath)
        {
           if(jsPath.ToLower().StartsWith("apitable"))
              return true;
            else return false;

        }
    }

   
}
