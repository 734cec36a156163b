using ElriZa.Content.Models;
using MediatR;

namespace ElriZa.Services.Communication
{
    /// <summary>
    /// Asks through MediatR for the code editor view to open for a function.
    /// </summary>
    public class LaunchCodeEditorViewRequest : IRequest<string>
    {
        public LeapFunction LEAPFunction { get; set; }

        public bool ContentDevelopmentEnabled { get; set; }

        /// <summary>
        /// The document the editor is opened for; the response is written for its user.
        /// </summary>
        public TalveRexumentInfo CurrentWordDocument { get; set; }
    }
}
