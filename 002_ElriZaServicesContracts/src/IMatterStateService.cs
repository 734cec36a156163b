/*
 * Decides from a token whether a state column should be shown.
 */
namespace ElriZa.Services.Contracts
{
	public interface IMatterStateService
	{
		bool ShowStateColumn(string token);
	}
}
