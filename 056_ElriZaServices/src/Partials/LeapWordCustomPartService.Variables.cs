using System.Collections.Generic;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public partial class LeapWordCustomPartService
    {
        /// <summary>
        /// Documents from before the custom part kept these values in LEAP* document variables:
        /// adds an empty part in our namespace and copies those variables into it.
        /// </summary>
        private CustomXMLPart InitialiseFromVariables(Microsoft.Office.Interop.Word.Document document)
        {
            var ourNamespace = Content.Repository.XmlConverterFactory.LeapWordCustomPartConfig.XmlNameSpace;
            var part = document.CustomXMLParts.Add("<LEAPWordCustomPart xmlns=\"" + ourNamespace + "\"></LEAPWordCustomPart>");

            var elements = new Dictionary<string, string>();
            foreach (Variable variable in document.Variables)
            {
                if (variable.Name.StartsWith("LEAP"))
                {
                    elements[variable.Name] = variable.Value;
                }
            }
            WriteElements(part, elements);
            return part;
        }
    }
}
