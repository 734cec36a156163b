/*
 * Fetches the active staff list asynchronously using an access token.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IStaffService
	{
		Task<List<Staff>> GetActiveStaffList(string accessToken);
	}
}
