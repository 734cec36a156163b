using ElriZa.Services;

namespace ElriZa.Robin.ContentControlSearch
{
    /// <summary>
    /// The document the search runs in, shared by the search views.
    /// </summary>
    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
    }
}
