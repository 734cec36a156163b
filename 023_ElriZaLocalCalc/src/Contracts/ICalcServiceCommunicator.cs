using ElriZa.LocalCalc.Model;
using System.Threading.Tasks;

namespace ElriZa.LocalCalc.Contracts
{
    public interface ICalcServiceCommunicator
    {
        ServiceType ServiceType { get; }
        string CalcServiceName { get; }
        Task<T> SendCalcRequest<T>(CalcRequest request);
    }

    public interface IMessageSender
    {
        void Send(string id, string message);
    }

    public interface IMessageListener
    {
        void Start();
        void Stop();
        bool IsMessageAvailable(string id);
        string GetMessage(string id);
    }
}
