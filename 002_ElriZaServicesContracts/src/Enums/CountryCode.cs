namespace ElriZa.Services.Contracts.Enums
{
	/// <summary>
	/// Integer values match ILeapPathService.CountryCode, so renumbering breaks that mapping.
	/// </summary>
	public enum CountryCode
	{
		/// <summary>Australia</summary>
		AU = 0,

		/// <summary>United Kingdom</summary>
		UK = 1,

		/// <summary>United States</summary>
		US = 2,

		/// <summary>Canada</summary>
		CA = 3,

		/// <summary>Ireland</summary>
		IE = 4,

		/// <summary>New Zealand</summary>
		NZ = 5,

		CAAlpha = 6,
		CAServer = 7,
		GB = UK
	}
}
