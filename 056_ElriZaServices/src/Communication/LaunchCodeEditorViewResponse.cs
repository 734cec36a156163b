/*
 * MediatR request carrying the code editor's outcome: the edited function plus modified and
 * recalculation flags.
 */
using ElriZa.Content.Models;
using MediatR;

namespace ElriZa.Services.Communication
{
    public class LaunchCodeEditorViewResponse : IRequest<string>
    {
        public bool ChangesRequireRecalculation { get; set; }

        public bool IsModified { get; set; }

        public LeapFunction LEAPFunction { get; set; }
    }
}
