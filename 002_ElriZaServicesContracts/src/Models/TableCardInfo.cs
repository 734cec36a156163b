/*
 * Groups a list of CardInfo entries under a table name and table id, and takes its identity from
 * the name and id only.
 */
using System;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class TableCardInfo : IEquatable<TableCardInfo>
    {
        public List<CardInfo> CardInfoList { get; set; }  = new List<CardInfo>();
        public string? Name { get; set; }
        public string Table_TableId { get; set; }

        public bool Equals(TableCardInfo other)
        {
            // CardInfoList is not compared, so two instances with different card lists still count
            // as equal.
            if (this.Name == other.Name && this.Table_TableId == other.Table_TableId)
                return true;
            return false;
        }

        public override int GetHashCode()
        {
            int hashName = (Name == null) ? 0 : Name.GetHashCode();
            int hashTableId = (Table_TableId == null) ? 0 : Table_TableId.GetHashCode();
            // Combines the two hashes by XOR, with null counted as 0, so a Name of "x" with a
            // Table_TableId of "x" hashes to 0.
            return hashName ^ hashTableId;
        }
}
}
