/*
 * MediatR request carrying a Visible flag; its handler replies with a bool.
 */
using MediatR;

namespace ElriZa.Robin.Communication
{
    public class eSignatureFieldVisibilityRequest : IRequest<bool>
    {
        public bool Visible { get; set; }
    }
}
