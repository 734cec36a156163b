/*
 * Watches a folder for new .json files and records each file name, minus its extension, as an
 * available message id. GetMessage then reads the file for an id and deletes it. The constructor
 * sets the folder and starts watching at once, so files created before that are not recorded.
 */
using ElriZa.LocalCalc.Contracts;
using Polly;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;

namespace ElriZa.LocalCalc
{
    public class FileMessageListenerService : IMessageListener
    {
        private FileSystemWatcher _fileSystemWatcher;
        private List<string> _listMessageIds = new List<string>();

        /// <summary>
        /// The constructor replaces this default before Start runs.
        /// </summary>
        public string ListenPath { get; set; } = @"C:\ProgramData\Northwind Desk\Cloud\CDE\Calc\Response\ba707d83-bdb1-4e3e-ba8e-be6ab9124bab";

        public FileMessageListenerService(string listenPath)
        {
            this.ListenPath = listenPath;
            Start();
        }

        public void Start()
        {
            _fileSystemWatcher = new FileSystemWatcher()
            {
                Path = ListenPath,
                Filter = "*.json"
            };
            _fileSystemWatcher.Created += OnNewMessage;
            _fileSystemWatcher.EnableRaisingEvents = true;
        }

        public void Stop()
        {
            _fileSystemWatcher.EnableRaisingEvents = false;
        }

        /// <summary>
        /// Records only the name, not the content; for example, a created file abc.json adds abc.
        /// Ids stay in the list after GetMessage deletes their file.
        /// </summary>
        protected virtual void OnNewMessage(object source, FileSystemEventArgs e)
        {
            var msgId = Path.GetFileNameWithoutExtension(e.FullPath);
            _listMessageIds.Add(msgId);
        }

        public bool IsMessageAvailable(string id)
        {
            return _listMessageIds.Contains(id);
        }

        public string GetMessage(string id)
        {
            string fullFilePath = Path.Combine(ListenPath, id + ".json");
            string message = string.Empty;

            // Retries the read on any exception, up to 21 attempts 200 ms apart, to cover a file
            // that cannot be read yet. If every attempt fails, the last exception propagates and
            // the file is not deleted.
            Policy
                .Handle<Exception>()
                .WaitAndRetry(20, retryAttempt => TimeSpan.FromMilliseconds(200), onRetry: (exception, timeSpan) => { })
                .Execute(() =>
                {
                    message = File.ReadAllText(fullFilePath);
                });

            // Deleting the file after reading it means each reply can be read only once.
            File.Delete(fullFilePath);

            return message;
        }
    }
}
