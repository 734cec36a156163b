/*
 * Exposes the current matter context and updates it asynchronously from a matter id, with an
 * optional project id and test-project flag.
 */
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IMatterContextService
	{
		string NonProjectMatterContextWarning { get; }
		MatterContextDTO MatterContext { get; }
		bool UsingProjectMatterContext { get; }
		Task UpdateMatterContext(string matterId, string projectId = null, bool? testProject = null);
	}
}
