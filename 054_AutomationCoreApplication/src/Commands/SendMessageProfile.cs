using AutoMapper;

namespace AutomationCore.Application.Commands
{
    public class SendMessageProfile : Profile
    {
        public SendMessageProfile()
        {
            // Members are matched by name from the domain payload to SendMessageRequest.
            CreateMap<AutomationCore.Domain.AutomationCorePayload, SendMessageRequest>();
        }
    }
}
