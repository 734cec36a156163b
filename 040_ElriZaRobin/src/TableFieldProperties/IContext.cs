/*
 * A row range for table field properties: a start index and a number of rows.
 */
namespace ElriZa.Robin.TableFieldProperties
{
    public interface IContext
    {
        int StartIndex { get; set; }

        int NumRows { get; set; }
    }
}
