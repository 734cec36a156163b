/*
 * Supplies the IObjectBuilder; the polling managers reach it through
 * ObjectBuilderFactory.Instance().
 */
namespace BrataNia.Client.Sync.Helper
{
    public interface IObjectBuilderFactory
    {
        IObjectBuilder GetBuilder();
    }
}
