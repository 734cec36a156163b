namespace ElriZa.Services
{
	/// <summary>
	/// Constants representing Word compatibility modes
	/// https://msdn.microsoft.com/en-us/library/bb258944(v=office.15).aspx
	/// </summary>
	public enum CompatibilityModes
	{
		/// <summary>
		/// There is no value 13 because Word skipped that version number.
		/// </summary>
		WORD2003 = 11,
		WORD2007 = 12,
		WORD2010 = 14,
		WORD2013 = 15,
		WORD2016 = 16
	}
}
