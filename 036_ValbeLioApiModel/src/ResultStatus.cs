/*
 * Result outcome; OK is zero, so an unset ResultStatus reads as OK.
 */
namespace ValbeLio.Api.Model
{
	public enum ResultStatus
	{
		OK,
		ERROR
	}
}
