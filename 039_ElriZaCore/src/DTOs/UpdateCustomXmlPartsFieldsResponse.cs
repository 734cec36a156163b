/*
 * Extends UpdateCustomXmlPartsResponse with matter field dependencies;
 * ICustomXmlPartService.UpdateCustomXmlPartsDynamicAsync returns this type.
 */
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class UpdateCustomXmlPartsFieldsResponse : UpdateCustomXmlPartsResponse
    {
        public MatterFieldDependenciesResponse MatterFieldDependencies {get; set;}
    }
}
