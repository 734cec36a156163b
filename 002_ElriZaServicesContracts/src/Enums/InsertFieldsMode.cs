namespace ElriZa.Services.Contracts.Enums
{
	/// <summary>
	/// In what mode the user want to insert fields in the document
	/// </summary>
	public enum InsertFieldsMode
	{
		/// <summary>
		/// Insert a regular field that will have a regular tag
		/// </summary>
		Normal,

		/// <summary>
		/// Insert a signature
		/// </summary>
		Signatures,

		/// <summary>
		/// Insert a matter table
		/// </summary>
		MatterTables,

		/// <summary>
		/// Insert a mapping
		/// </summary>
		Mapping,

		/// <summary>
		///  Insert a Boolean mapping
		/// </summary>
		BooleanMapping,

		/// <summary>
		/// Insert an Array mapping.
		/// </summary>
		ArrayMapping,

		/// <summary>
		/// Insert fields into repeating sections
		/// </summary>
		RepeatingSection,

		/// <summary>
		///  Insert an Excel field.
		/// </summary>
		ExcelInsertField,

		/// <summary>
		/// Inserting a Word Bookmark Field.
		/// </summary>
		BookmarkField,

		Text, Date, Number, Department, HTML, Previous, AllowSkeletonFields, TemplateDevelopment,
		InsertFields = Normal, Field = Normal, Signature = Signatures, eSignature = Signatures, eSignatures = Signatures, Table = MatterTables, Boolean = BooleanMapping,
		Repeating = ArrayMapping, WorkSheet = ExcelInsertField, ExcelDataSource = ExcelInsertField, BookMark = BookmarkField, Bookmarks = BookmarkField
	}
}
