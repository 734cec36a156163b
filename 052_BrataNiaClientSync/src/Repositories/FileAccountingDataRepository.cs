/*
 * Writes billing description text to AutoCompleteText.json in the accounting data folder and
 * retries when a write fails. The folder comes from the constructor, or from the current context
 * when it was given as null.
 */
using System.Threading;
using log4net;
using BrataNia.Client.Sync.Configuration;
using System;
using System.IO;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileAccountingDataRepository : IAccountingDataRepository
    {
        private readonly string _accountingDataFolder;
        private const string FileName = "AutoCompleteText.json";
        private readonly log4net.ILog _log;

        public FileAccountingDataRepository() : this(null) { }

        public FileAccountingDataRepository(string accountingDataFolder)
        {
            _accountingDataFolder = accountingDataFolder;
            _log = LogManager.GetLogger(nameof(FileAccountingDataRepository));
        }

        /// <summary>
        /// Null or whitespace input returns without touching the file. A successful write replaces
        /// the whole file, because StreamWriter truncates any existing content.
        /// </summary>
        public void SaveBillingDescription(string billingDescriptions)
        {
            if (string.IsNullOrWhiteSpace(billingDescriptions))
                return;
            // Makes at most three attempts. Each failure is logged and followed by a one-second
            // pause, including after the third. The method then returns without throwing, so
            // callers cannot tell that the save failed.
            var retries = 0;
            while (retries < 3)
            {
                retries++;
                try
                {
                    using (var writer = new StreamWriter(Path.Combine(AccountingDataFolder, FileName)))
                    {
                        writer.Write(billingDescriptions);
                        writer.Flush();
                    }

                    _log.Info("save billing descriptions OK.");
                    break;
                }
                catch (Exception ex)
                {
                    _log.Error(ex);
                    Thread.Sleep(1000);
                }
            }
        }

        private string AccountingDataFolder
        {
            // Resolved on every access, so a null folder follows whatever context is current at
            // the moment of writing.
            get { return _accountingDataFolder ?? ContextManager.CurrentContext.Storage.AccountingDataFolder; }
        }
    }
}
