/*
 * Fetches a matter's correspondence asynchronously as document nodes, given a token.
 * useLocalResources defaults to false.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IMatterCorrespondenceService
	{
		Task<List<DocumentNode>> GetMatterCorrespondenceListAsync(string matterId, string token, bool useLocalResources = false);
	}
}
