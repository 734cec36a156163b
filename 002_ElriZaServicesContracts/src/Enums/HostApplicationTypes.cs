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

		// names the add-ins use (Visual Basic callers write WORD and Word alike)
		Unknown = UnknownApplication, None = UnknownApplication,
		[Description("EXCEL")] Excel = MicrosoftExcel,
		[Description("WORD")] Word = MicrosoftWord,
		[Description("OUTLOOK")] Outlook = MicrosoftOutlook
	}
}
