namespace BrataNia.Client.Sync.Helper
{
	using System;
	using System.Collections.Generic;

	class GuidCombGenerator
	{
		/// <summary>
		/// Obtains an instance that compares guids so they are ordered as in SQLServer.
		/// </summary>
		/// <returns>A guid comparer.</returns>
		public static IComparer<Guid> Comparer
		{
			get
			{
				return guidComparer;
			}
		}

		/// <summary>
		/// Reference date for sequence generation of Guids.
		/// </summary>
		private static readonly DateTime baseDate = new DateTime(1900, 1, 1);

		/// <summary>
		/// Generic Guid Comparer.
		/// </summary>
		private static readonly IComparer<Guid> guidComparer = new GuidComparer();

		/// <summary>
		/// Generate a Comb Guid.
		/// </summary>
		/// <returns>
		/// The comb guid.
		/// </returns>
		public static Guid GenerateComb()
		{
			// Starts from random bytes and overwrites the last 6: 2 bytes of days and 4 bytes of
			// time. The GUID therefore sorts by creation time under SQL Server ordering.
			var guidArray = Guid.NewGuid().ToByteArray();
			var now = DateTime.Now;
			// Days are counted from 1900-01-01 in local time. Only the low 16 bits are kept below,
			// so the count wraps after 65,535 days.
			var days = new TimeSpan(now.Ticks - baseDate.Ticks);
			var timeOfDay = now.TimeOfDay;
			var daysArray = BitConverter.GetBytes(days.Days);
			// Dividing by 3.333333 matches SQL Server's 1/300 s time steps. The whole time of day
			// in milliseconds is used.
			var msecsArray = BitConverter.GetBytes((long)(timeOfDay.TotalMilliseconds / 3.333333));

			// Reverse the bytes to match SQL Servers ordering
			Array.Reverse(daysArray);
			// After reversal the most significant bytes come first, and the tail of each array is
			// copied into the GUID.
			Array.Reverse(msecsArray);
			// Copy the bytes into the guid
			Array.Copy(daysArray, daysArray.Length - 2, guidArray, guidArray.Length - 6, 2);
			Array.Copy(msecsArray, msecsArray.Length - 4, guidArray, guidArray.Length - 4, 4);

			return new Guid(guidArray);
		}
	}
}
