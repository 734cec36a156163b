using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class InsertClauseViewModel
    {
        private TalveRexumentInfo _talveRexumentInfo;
    }
}
