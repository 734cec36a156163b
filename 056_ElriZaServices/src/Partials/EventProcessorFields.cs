using ElriZa.LeapEventsService;
using ElriZa.Services.Contracts;

namespace ElriZa.Services
{
    // The fields each partial class's constructor sets and its methods read.

    public partial class CalcApiEventProcessor
    {
        private readonly ILeapEventSender _leapEventSender;
    }

    public partial class DocumentBuilderEventProcessor
    {
        private readonly ILeapEventSender _leapEventSender;
    }

    public partial class WordAppEventProcessor
    {
        private readonly ILeapEventSender _leapEventSender;
    }

    public partial class ConditionalFieldViewManager
    {
        private IWordDocumentProvider _wordDocumentProvider;
    }

    public partial class DocumentCalculationSessionService
    {
        private readonly ITalveRexumentInfo _talveRexumentInfo;
    }
}
