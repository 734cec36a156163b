/*
 * Pairs an untyped merge field object with a LeapTableField result.
 */
using ElriZa.Content.Models;

namespace ElriZa.Core.DTOs
{
    public class TableFieldResult
    {
        public object MergeField {get; set;}
        public LeapTableField Result {get; set;}
    }
}
