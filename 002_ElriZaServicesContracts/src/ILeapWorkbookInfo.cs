namespace ElriZa.Services.Contracts
{
	/// <summary>
	/// Represents settings and state for an Excel Workbook.
	/// </summary>
	public interface ILeapWorkbookInfo : IRenmeNiaDocumentInfo
	{
		/// <summary>
		/// Typed as object so this contract does not need a reference to Excel interop.
		/// </summary>
		object Workbook { get; set; }

		string InternalGuid { get; set; }
	}
}
