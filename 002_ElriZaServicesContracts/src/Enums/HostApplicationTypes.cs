using System.ComponentModel;

namespace ElriZa.Services.Contracts.Enums
{
	/// <summary>
	/// Description text holds the upper-case host name; UnknownApplication has none.
	/// </summary>
	public enum HostApplicationTypes
	{
		UnknownApplication, //Unknown Application Type

		[Description("EXCEL")]
		MicrosoftExcel, //Excel

		[Description("WORD")]
		MicrosoftWord, //Word

		[Description("OUTLOOK")]
		MicrosoftOutlook, //Outlook
	}
}
