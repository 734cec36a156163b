/*
 * Confirmed dialog values: a zero-based start index and a row count, where 0 means automatic.
 */
namespace ElriZa.Robin.TableFieldProperties
{
    public class TablePropertiesOutput
    {
        public int StartIndex { get; set; }
        public int NumRows { get; set; }
    }
}
