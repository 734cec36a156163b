namespace ElriZa.Services.Contracts.Models
{
	/// <summary>
	/// Enumeration to specify valid contact types:
	/// </summary>
	public enum ContactType
	{
		/// <summary>
		/// Addressing roles for a contact.
		/// </summary>
		From,

		To,

		Cc,

		Bcc,
	}
}
