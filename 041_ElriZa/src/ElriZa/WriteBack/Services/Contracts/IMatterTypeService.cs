/*
 * Declares one async lookup of a matter type by id, authorised by an access token.
 */
using ElriZa.WriteBack.DTOs;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services.Contracts
{
	public interface IMatterTypeService
	{
		Task<MatterTypeDTO> GetMatterType(string accessToken, string matterTypeId);
	}
}
