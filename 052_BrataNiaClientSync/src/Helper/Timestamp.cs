/*
 * Supplies the fixed tag name "timestamp" and the current UTC time in ticks.
 */
using System;

namespace BrataNia.Client.Sync.Helper
{
	class Timestamp
	{
        static public string GetTagName()
        {
            return "timestamp";
        }

		static public long GetTicksOfUtcNow()
		{
			return DateTime.UtcNow.Ticks;
		}
	}
}
