/*
 * Fixed status codes and the bookmark name used for checks on the Word body bookmark and on merge
 * state.
 */
namespace ElriZa.Services.Contracts
{
	public static class WordConstants
	{
		public const int BODY_BOOKMARK_DOESNT_EXIST = 0;

		public const int BODY_BOOKMARK_IS_EMPTY = 1;

		public const int DOCUMENT_IS_NO_LONGER_MERGED = 38;

		public const string BODY_BOOKMARK = "BODY";
	}
}
