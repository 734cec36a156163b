namespace BrataNia.Client.Sync.Helper
{
	using System;
	using System.Collections.Generic;

	/// <summary>
	/// Orders GUIDs the way SQL Server sorts uniqueidentifier, so comb GUIDs compare by their
	/// embedded time.
	/// </summary>
	class GuidComparer : IComparer<Guid>
	{
		/// <summary>
		/// Index of the importance of the bytes in a byte array.
		/// Array has to be in ascending order.
		/// Example:
		/// 0 is the least  1 is the 2nd least, ... , 15 is the most
		/// </summary>
		/// <remarks>
		/// Indexes taken from Beautiful Code:
		///   http://oreilly.com/catalog/9780596510046/chapter/ch34.pdf
		/// </remarks>
		private static readonly int[] importance = new[] { 3, 2, 1, 0, 5, 4, 7, 6, 9, 8, 15, 14, 13, 12, 11, 10 };

		/// <summary>
		/// Compares two Guids where one is sequential and the other is not by SQL sort order.
		/// </summary>
		/// <param name="x">one guid to compare.</param>
		/// <param name="y">another guid to compare.</param>
		/// <returns>the comparison result, essentially x-y.</returns>
		public int Compare(Guid x, Guid y)
		{
			var xGuid = x.ToByteArray();
			var yGuid = y.ToByteArray();
			// Walks from the most significant position, bytes 10-15 first, then 8-9, 6-7, 4-5 and
			// 0-3. The first differing byte decides the result.
			for (var i = importance.Length - 1; i >= 0; --i)
			{
				var importanceLevel = importance[i];
				var difference = xGuid[importanceLevel].CompareTo(yGuid[importanceLevel]);
				if (difference != 0)
				{
					return difference;
				}
			}

			return 0;
		}
	}
}
