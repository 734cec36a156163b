// A stand-in for the sync server (its WCF services, the sync-message API and the file download page),
// listening on 127.0.0.1 only: WCF on the given port, HTTP on the port after it.
//   mono BrataNia.SyncServer.exe <port> <dataFolder>
// It runs until its standard input closes or it is killed.
using System;
using System.ServiceModel;
using System.Threading;
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.SyncServer
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            var port = args.Length > 0 ? int.Parse(args[0]) : 8731;
            var dataFolder = args.Length > 1 ? args[1] : "syncserver-data";
            var store = new Store(dataFolder);
            var services = new SyncServices(store);

            var host = new ServiceHost(services, new Uri("http://127.0.0.1:" + port + "/"));
            // Each endpoint gets a binding of its own: under Mono, endpoints sharing one binding instance leave
            // all but the first unanswered.
            Func<BasicHttpBinding> binding = () => new BasicHttpBinding { MaxReceivedMessageSize = 104857600 };
            host.AddServiceEndpoint(typeof(IAuthenticationService), binding(), "AuthenticationService.svc/authentication");
            host.AddServiceEndpoint(typeof(ISubscriptionService), binding(), "SubscriptionService.svc/subscription");
            host.AddServiceEndpoint(typeof(ISyncMessageService), binding(), "SyncMessageService.svc/message");
            host.AddServiceEndpoint(typeof(IFileService), new BasicHttpBinding { TransferMode = TransferMode.Streamed, MaxReceivedMessageSize = 1073741824 }, "FileService.svc/file");
            host.Open();
            var queryHost = new ServiceHost(new RawService(services));
            queryHost.AddServiceEndpoint(typeof(IRawService), binding(), "http://127.0.0.1:" + port + "/QueryService.svc/query");
            queryHost.Open();
            var commandHost = new ServiceHost(new RawService(services));
            commandHost.AddServiceEndpoint(typeof(IRawService), binding(), "http://127.0.0.1:" + port + "/CommandService.svc/command");
            commandHost.Open();

            var api = new HttpApi(store, "http://127.0.0.1:" + (port + 1) + "/");
            api.Start();
            Console.WriteLine("sync server stand-in: wcf http://127.0.0.1:{0}/ api http://127.0.0.1:{1}/ data {2}", port, port + 1, dataFolder);

            var stop = new ManualResetEvent(false);
            new Thread(() =>
            {
                while (Console.In.ReadLine() != null)
                {
                }
                stop.Set();
            }) { IsBackground = true }.Start();
            stop.WaitOne();

            api.Stop();
            commandHost.Close();
            queryHost.Close();
            host.Close();
            return 0;
        }
    }
}
