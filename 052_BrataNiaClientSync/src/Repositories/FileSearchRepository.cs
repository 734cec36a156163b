/*
 * Keeps the search menu and search orders as XML files in the current context's search folder,
 * with one file per order named by OrderId. There are two save paths for orders, and each first
 * reads the stored file to decide whether to overwrite it. SaveSearchOrder refuses an order whose
 * SequenceNumber is lower than the stored one. SaveSearchOrderNotToUse refuses any update to an
 * order stored with Status "complete". If that check fails, the error is logged and the save still
 * goes ahead.
 */
using System.IO;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileSearchRepository : ISearchRepository
    {
        private const string SearchMenuFileName = "SearchMenu.xml";
        private readonly ILog _log;

        public FileSearchRepository()
        {
            _log = LogManager.GetLogger("FileSearchRepository");
        }

        /// <summary>
        /// folder where all the search order files are saved in this institution
        /// </summary>
        private static string SearchFolder => ContextManager.CurrentContext.Storage.SearchFolder;

        public void SaveSearchMenu(SearchMenu searchMenu)
        {
            // There is a single menu file, so each call overwrites the previous menu.
            XmlFile.ExclusiveSave(searchMenu.Data, Path.Combine(SearchFolder, SearchMenuFileName));
        }

        public void SaveSearchOrder(SearchOrder searchOrder)
        {
            //don't allow orders to go back in time
            string searchOrderPath = Path.Combine(SearchFolder, searchOrder.OrderId + ".xml");
            if (File.Exists(searchOrderPath))
            {
                try
                {
                    var existingOrderStoredInDb = XmlFile.ExclusiveRead(searchOrderPath);
                    var existingSequenceNumber = XmlHelper.GetOptional<long?>(existingOrderStoredInDb, "SequenceNumber");
                    var receivedMessageSequenceNumber = searchOrder.SequenceNumber();

                    // Stored 12 and received 9 logs and skips the save. A received 12 or higher is
                    // saved, and so is an order where either number is missing.
                    if (existingSequenceNumber != null && receivedMessageSequenceNumber != null &&
                        receivedMessageSequenceNumber < existingSequenceNumber)
                    {
                        _log.Error("Received a search order whose sequence number is lower than the one we already had. received : " + searchOrder.SequenceNumber() + " already had : " + existingSequenceNumber);
                        return;
                    }
                }
                catch (System.Exception e)
                {
                    // If the stored file can't be read or parsed, the guard is dropped and the new
                    // order overwrites it.
                    _log.Error(e);
                }
            }

            // Save errors are logged and not thrown, so the caller can't tell whether the file was
            // written.
            try
            {
                _log.Info($"received search order {searchOrder.OrderId} with status = {searchOrder.Status}");
                string path = Path.Combine(SearchFolder, searchOrder.OrderId + ".xml");
                _log.Info($"save to {path}");
                XmlFile.ExclusiveSave(searchOrder.Data, path);
            }
            catch (System.Exception e)
            {
                _log.Error(e);
            }
        }

        public void SaveSearchOrderNotToUse(SearchOrder searchOrder)
        {
            //don't allow orders to go back in time
            string searchOrderPath = Path.Combine(SearchFolder, searchOrder.OrderId + ".xml");
            if (File.Exists(searchOrderPath))
            {
                try
                {
                    var existingOrder = XmlFile.ExclusiveRead(searchOrderPath);
                    var existingStatus = XmlHelper.GetOptional<string>(existingOrder, "Status");
                    if (existingStatus != null)
                    {
                        // The comparison is ordinal and ignores case, so "Complete" and "COMPLETE"
                        // also block the update. No other stored status blocks it.
                        if(string.Compare(existingStatus, "complete", System.StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            //ignore if attempting to go backwards
                            _log.Error($"received search order update {searchOrder.OrderId} for an order that is already completed.");
                            return;
                        }
                    }
                }
                catch (System.Exception e)
                {
                    _log.Error(e);
                }
            }

            try
            {
                _log.Info($"received search order {searchOrder.OrderId} with status = {searchOrder.Status}");
                string path = Path.Combine(SearchFolder, searchOrder.OrderId + ".xml");
                _log.Info($"save to {path}");
                XmlFile.ExclusiveSave(searchOrder.Data, path);
            }
            catch (System.Exception e)
            {
                _log.Error(e);
            }
        }

        /// <summary>
        /// Reads "&lt;id&gt;.xml" directly, without the existence check the save methods make
        /// first.
        /// </summary>
        public SearchOrder Find(int searchOrderId)
        {
            return new SearchOrder(XmlFile.ExclusiveRead(Path.Combine(SearchFolder, $"{searchOrderId}.xml")));
        }

        public IRepository New()
        {
            // Returns this same instance, since the only per-instance state is the logger.
            return this;
        }
    }
}
