/*
 * Holds a table field's id, row count and start index.
 */
namespace ElriZa.Services
{
    public class TableFieldPropertiesDTO
    {
        public string Id { get; set; }
        public int NumRows { get; set; }

        public int StartIndex { get; set; }
    }
}
