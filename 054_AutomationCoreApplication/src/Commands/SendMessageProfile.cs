using AutoMapper;

namespace AutomationCore.Application.Commands
{
    public class SendMessageProfile : Profile
    {
        public SendMessageProfile()
        {
            // Members are matched by name from SendMessageRequest to the domain payload.
            CreateMap<SendMessageRequest, AutomationCore.Domain.AutomationCorePayload>();
        }
    }
}
