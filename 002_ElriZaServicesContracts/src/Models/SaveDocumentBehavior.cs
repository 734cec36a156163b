/*
 * StringEnumConverter makes Json.NET write and read these by member name, such as "alwaysSave",
 * rather than by number. The Display attributes give readable labels.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.ComponentModel.DataAnnotations;

namespace ElriZa.Services.Contracts.Models
{
	[JsonConverter(typeof(StringEnumConverter))]
	public enum SaveDocumentBehavior
	{
		[Display(Name = "Always Save")]
		alwaysSave,
		[Display(Name = "Prompt to Save")]
		promptToSave,
		[Display(Name = "Never Save")]
		neverSave
	}
}
