/*
 * MediatR request, answered with a string, that carries user and matter GUIDs, default table
 * paths, a function id and an untyped function parameter.
 */
using System;
using MediatR;

namespace ElriZa.Services.Communication
{
    public class LaunchParameterViewRequest : IRequest<string>
    {
        public Guid UserGUID { get; set; }

        public Guid MatterGUID { get; set; }

        public string DefaultJsPathTable { get; set; }

        public string DefaultJsPathTableFileOrder { get; set; }

        public string FunctionId { get; set; }

        public object FunctionParameter { get; set; }
    }
}
