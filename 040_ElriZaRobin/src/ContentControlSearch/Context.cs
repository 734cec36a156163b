/*
 * Holds the document the search runs against as the shared IContext.
 */
using ElriZa.Services;

namespace ElriZa.Robin.ContentControlSearch
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
    }
}
