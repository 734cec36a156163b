namespace ElriZa.Services.Contracts.Enums
{
	/// <summary>
	/// How error handling and reporting should be configured.
	/// </summary>
	public enum ErrorHandlingMode
	{
		/// <summary>
		/// No errors will be reported.
		/// </summary>
		NoErrors,

		/// <summary>
		/// Only expected errors will be reported.
		/// </summary>
		ExpectedErrors,

		/// <summary>
		/// All errors will be reported.
		/// </summary>
		AllErrors,

		Ignore = NoErrors, ShutUpHostApplication = NoErrors, OnlyShowExpectedErrors = ExpectedErrors, ShowAllErrors = AllErrors
	}
}
