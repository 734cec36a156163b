/*
 * Reads the staff info list asynchronously and derives a staff member's initials from one list
 * entry.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqliteStaffInfoListService
	{
		Task<List<StaffInfoListDTO>> GetStaffInfoList();

		string GetStaffInitials(StaffInfoListDTO dto);
	}
}
