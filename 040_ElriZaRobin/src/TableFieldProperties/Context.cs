/*
 * Start index and row count, where a NumRows of zero means automatic.
 */
namespace ElriZa.Robin.TableFieldProperties
{
    public class Context : IContext
    {
        public int StartIndex { get; set; }
        public int NumRows { get; set; }
    }
}
