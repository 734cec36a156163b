/*
 * Pairs a sort direction with the member path to sort by.
 */
using System.ComponentModel;

namespace ElriZa.Services.Contracts.Model
{
    public class MatterSortInfo
    {
        public ListSortDirection SortDirection { get; set; }

        public string SortMemberPath { get; set; }
    }
}
