/*
 * Reads a boolean time-recorded value for the matter with the given GUID.
 */
using System;

namespace ElriZa.Services.Contracts
{
	public interface IMatterService
	{
		bool GetTimeRecordedMatterValue(Guid matterGUID);
	}
}
