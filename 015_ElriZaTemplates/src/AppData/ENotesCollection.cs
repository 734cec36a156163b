/*
 * Holds general and matter eNote entries and tables in four lists, all created empty so callers
 * can add without null checks.
 */
using System.Collections.Generic;
using ElriZa.Content.Enotes;

namespace ElriZa.Templates.AppData
{
	public class ENotesCollection
	{
		public ENotesCollection()
		{
			this.ENotes = new List<ENote>();
			this.ENoteTables = new List<EnoteTable>();
			this.MatterENotes = new List<ENote>();
			this.MatterENoteTables = new List<EnoteTable>();
		}

		/// <summary>
		/// True when any of the four lists holds at least one item.
		/// </summary>
		public bool IsNotEmpty
		{
			get
			{
				return this.ENotes.Count > 0 || this.ENoteTables.Count > 0 || this.MatterENotes.Count > 0 || this.MatterENoteTables.Count > 0;
			}
		}

		public List<ENote> ENotes { get; set; }

		public List<EnoteTable> ENoteTables { get; set; }

		public List<ENote> MatterENotes { get; set; }

		public List<EnoteTable> MatterENoteTables { get; set; }
	}
}
