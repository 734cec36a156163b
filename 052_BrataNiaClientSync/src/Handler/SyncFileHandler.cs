/*
 * Base class for the typed sync file handlers. Each subclass fixes one SyncDataType in its
 * constructor. Handle checks that the file's type matches, runs the subclass import, logs and
 * rethrows any failure, and attempts to delete the sync file whether the import succeeded or
 * failed.
 */
using System;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
    public abstract class SyncFileHandler
    {
        protected abstract void HandleSyncFile(SyncFile file);

        protected SyncFileHandler(SyncDataType syncDataType)
        {
            DataType = syncDataType;
        }

        public bool CanHandle(SyncDataType dataType)
        {
            return dataType == DataType;
        }

        protected SyncDataType DataType { get; private set; }

        /// <summary>
        /// A type mismatch throws before the try block, so a file of the wrong type is not deleted
        /// and stays available for a matching handler.
        /// </summary>
        public void Handle(SyncFile syncFile)
        {
            var dataType = syncFile.GetSyncType();

            if (!CanHandle(dataType))
            {
                throw new InvalidOperationException(@"can not handle sync data type " + dataType);
            }

            try
            {
                HandleSyncFile(syncFile);
            }
            catch
            {
                var className = GetType().Name;
                LogManager.GetLogger(className).Error(className + @" encounters error while handling sync file of type " + dataType);
                throw;
            }
            finally
            {
                FileHelper.TryDelete(syncFile.SyncFileName);
            }
        }
    }
}
