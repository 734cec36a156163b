namespace ValbeLio.Api.Model
{
    /// <summary>
    /// Marks a reference to one engine field, by table and field ids or by path.
    /// </summary>
    public interface IFieldRef
    {
    }
}
