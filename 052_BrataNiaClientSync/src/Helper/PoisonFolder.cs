/*
 * Keeps a per-folder track.xml record of files left in a poison folder and decides which may be
 * retried. GetResendFiles loads the record, drops entries whose file is gone from both the poison
 * folder and its parent send folder, adds newly found files at count zero, raises each count up to
 * the cap, saves the record, and returns those still under the cap. Each call thus counts as one
 * retry.
 */
namespace BrataNia.Client.Sync.Helper
{
    using System;
    using System.IO;
    using BrataNia.Common.Xml;
    using BrataNia.Client.Sync.Model;
    using System.Collections.Generic;
    using System.Xml.Linq;
    using System.Linq;

    /// <summary>
    /// The poison folder holds the documents.send files that have not been uploaded again. Use this class to
    /// retrieve the poisoned files and save the status back to a file meta data file
    /// </summary>
    internal class PoisonFolder
    {
        private readonly string _folder;
        private const string TrackFileName = "track.xml";
        /// <summary>
        /// Trace: a new file is added at 0 and raised to 1 on its first scan; the scan that raises
        /// it to 15 stops returning it, so it is offered on at most 14 scans.
        /// </summary>
        private const int MaxRetry = 15;

        public PoisonFolder(string folder)
        {
            if (string.IsNullOrEmpty(folder))
            {
                throw new ArgumentException("folder can not be null or empty.");
            }
            _folder = folder;
        }

        public string Folder
        {
            get { return _folder; }
        }

        private IEnumerable<FileNotUploaded> GetTrackInfo()
        {
            string trackFile = Path.Combine(_folder, TrackFileName);
            if (!File.Exists(trackFile))
            {
                return new List<FileNotUploaded>();
            }

            // Each child element of the root becomes one entry, matching the Track element written
            // by SaveTrackInfo.
            return XmlFile.ExclusiveRead(trackFile)
                .Elements()
                .Select(e => new FileNotUploaded().FromXml(e))
                .ToList();
        }

        public IEnumerable<FileNotUploaded> GetResendFiles()
        {
            if (!Directory.Exists(_folder))
            {
                return new List<FileNotUploaded>();
            }

            // The send folder is the poison folder's parent; a file already moved back there keeps
            // its entry and its count.
            var sendFolder = Directory.GetParent(_folder);
            var previousTrackInfo = GetTrackInfo();

            // take out the files missing in poison folder and
            // send folder 
            var remove = previousTrackInfo
                .Select(f => new {f, fileInSendFolder = Path.Combine(sendFolder.FullName, f.FileName)})
                .Select(a => new {a, fileInPoisonFolder = Path.Combine(_folder, a.f.FileName)})
                .Where(a => !File.Exists(a.fileInPoisonFolder) && !File.Exists(a.a.fileInSendFolder))
                .Select(a => a.a.f);
            // remove is a lazy query, evaluated here; Except is a set operation, so duplicate
            // entries are dropped as well.
            var previous = previousTrackInfo.Except(remove, new FileNotUploadComparer()).ToList();

            foreach (var fileName in Directory.GetFiles(_folder))
            {
                string fn = Path.GetFileName(fileName);
                // track.xml itself lives in this folder and gets an entry here too; the final
                // filter leaves it out of the result.
                if (!previous.Any(p => p.FileName == fn))
                {
                    previous.Add(new FileNotUploaded { FileName = fn, Created = DateTime.Now, ResendCount = 0});
                }
            }
            
            previous.ForEach(f =>
            {
                if (f.ResendCount < MaxRetry)
                {
                    f.ResendCount++;
                }
            }); 

            SaveTrackInfo(previous);
            // The counts are saved before this filter, so entries at the cap stay in track.xml
            // while their file remains.
            return previous.Where(f => f.ResendCount < MaxRetry && f.FileName != TrackFileName);
        }

        private void SaveTrackInfo(IEnumerable<FileNotUploaded> files)
        {
            var track = new XElement("Track", new XAttribute("targent", _folder));
            foreach (var f in files)
            {
                track.Add(f.ToXml());   
            }
            XmlFile.ExclusiveSave(track, Path.Combine(_folder, TrackFileName));
        }
    }

}
