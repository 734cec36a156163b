/*
 * MediatR request naming a precedent by id and type, plus an internal GUID.
 */
using MediatR;

namespace ElriZa.Services.Communication
{
    public class PrecedentUsageRequest : IRequest<string>
    {
        public string PrecedentId { get; set; }

        public string PrecedentType { get; set; }

        public string InternalGUID { get; set; }
    }
}
