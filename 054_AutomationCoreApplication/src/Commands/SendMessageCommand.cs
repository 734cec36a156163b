/*
 * Carries a message request through MediatR: the nested handler maps the request to the domain
 * payload with AutoMapper, then awaits the message service to send it.
 */
using AutoMapper;
using MediatR;

namespace AutomationCore.Application.Commands
{
    public class SendMessageCommand : IRequest<Unit>
    {   
        public required SendMessageRequest Payload { get; set; }

        public class Handler : IRequestHandler<SendMessageCommand, Unit>
        {
            private readonly IMapper _mapper;
            private IAPIMessageService _messageService;

            public Handler(IAPIMessageService messageService, IMapper mapper)
            {
                _messageService = messageService;
                _mapper = mapper;
            }
            public async Task<Unit> Handle(SendMessageCommand command, CancellationToken cancellationToken)
            {
                var payload = _mapper.Map<AutomationCore.Domain.AutomationCorePayload>(command.Payload);
                // SendToLD is taken from the original request rather than the mapped payload and
                // passed as a separate flag.
                await _messageService.SendMessage(payload, command.Payload.SendToLD);
                return Unit.Value;
            }
        }
    }
}
