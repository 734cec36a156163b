/*
 * Declares a single asynchronous operation that saves a critical date for a given user from a
 * request object.
 */
using ElriZa.Core.Models;
using ElriZa.WriteBack.DTOs;
using System.Threading.Tasks;

namespace DocumentBuilder.Services.Contracts
{
	public interface ISuperDiaryApiService
	{
		Task SaveCriticalDate(IUserInfo userInfo, SaveCriticalDateRequest saveCriticalDateRequest);
	}
}
