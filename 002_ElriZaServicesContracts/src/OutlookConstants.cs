/*
 * Holds a fixed placeholder link string for Outlook-related code.
 */
namespace ElriZa.Services.Contracts
{
	public static class OutlookConstants
	{
	public const string LC_PLACEHOLDER_LINK = "http://lc";
	}
}
