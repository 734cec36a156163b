/*
 * Document access levels with NotApplicable as zero. The final three members are aliases of View
 * or PublicView.
 */
namespace ElriZa.Services.Contracts.Models
{
	public enum ObvoLioDocumentAccessType
	{
		NotApplicable,

		None,

		View,

		AddComment,

		Sign,

		Modify,

		Owner,

		PublicView,

		Download,
		ViewOnly = View, TrustedPartyAccess = View, AccessWithAccessCode = PublicView
	}
}
