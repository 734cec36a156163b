/*
 * Enumerates three enote properties: Index, Note and Field.
 */
namespace ElriZa.Templates.AppData
{
    public enum ENoteProperty
    {
        Index,
        Note,
        Field
    }
}
