/*
 * Empty MediatR request answered with a string; its type alone carries meaning.
 */
using MediatR;

namespace ElriZa.Services.Communication
{
    public class PasteWithFieldsRequest : IRequest<string>
    {
    }
}
