/*
 * Looks up PDF security settings for a given user id.
 */
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Services.Contracts
{
	public interface IPdfSecurityService
	{
		PDFSecurityInfo GetUserPdfSecurity(string userId);
	}
}
