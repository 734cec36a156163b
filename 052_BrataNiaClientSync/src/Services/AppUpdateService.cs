/*
 * Asks the query service through a ProxyFactory proxy for version information about the given
 * current version, and parses the XML string it returns into an AppUpgradeInfo. The channel is
 * closed after a successful parse. On any exception the channel is aborted and the exception is
 * rethrown unchanged.
 */
namespace BrataNia.Client.Sync.Services
{
    using Model;
    using BrataNia.Contracts.ServiceContracts;
    using System;
    using System.ServiceModel;
    using System.Xml.Linq;

    internal class AppUpdateService : IAppUpdateService
    {
        public AppUpgradeInfo GetLatestVersion(string currentVersion)
        {
            // Declared outside the try so every catch block can abort it; it stays null if proxy
            // creation throws, and then nothing is aborted.
            ICommunicationObject comm = null;
            try
            {
                var factory = new ProxyFactory();
                var service = factory.CreateQueryServiceProxy();
                comm = service as ICommunicationObject;
                // Close runs only after XElement.Parse succeeds, so a malformed reply lands in a
                // catch block and aborts the channel instead.
                var info = new AppUpgradeInfo(XElement.Parse(service.CheckAppVersion(currentVersion)));
                if (comm != null)
                {
                    comm.Close();
                }
                return info;
            }
            catch (CommunicationException)
            {
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
            catch (TimeoutException)
            {
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
            catch (Exception)
            {
                if (comm != null)
                {
                    comm.Abort();
                }
                throw;
            }
        }
    }
}
