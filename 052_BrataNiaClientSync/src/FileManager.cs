/*
 * Wraps file-system operations behind IFileManager. It deletes files with retries, lists files by
 * pattern with optional filtering, moves and copies files, clears the read-only flag, and checks
 * whether a file can be opened exclusively.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace BrataNia.Client.Sync
{
	internal class FileManager : IFileManager
	{
		private readonly ILog _log;

		public FileManager()
		{
			_log = LogManager.GetLogger("FileManager");
		}

		public void Delete(string fileName)
		{
			IOException exception = null;
			const int maxTryCount = 3;
			var tryCount = 0;
			// Only IOException is retried, up to three attempts with no pause between them; any
			// other exception escapes at once, and after the third IOException the last one is
			// rethrown.
			while (tryCount < maxTryCount)
			{
				tryCount++;
				try
				{
					File.Delete(fileName);
					return;
				}
				catch (IOException ex)
				{
					exception = ex;
				}
			}

			if (exception != null)
			{
				throw exception;
			}
		}

		public IEnumerable<FileInfo> GetFiles(string folder, string searchPattern)
		{
			var di = new DirectoryInfo(folder);
			return di.GetFiles(searchPattern);
		}

		public IEnumerable<FileInfo> GetFiles(string folder, string searchPattern, Predicate<FileInfo> selector)
		{
			var di = new DirectoryInfo(folder);
			// DirectoryInfo.GetFiles runs immediately, but the selector runs lazily as the result
			// is enumerated.
			return di.GetFiles(searchPattern).Where(f => selector(f));
		}

		public void Move(string source, string dest)
		{
			File.Move(source, dest);
		}

		public void Copy(string source, string dest, bool overwrite)
		{
			File.Copy(source, dest, overwrite);
		}

		public void EnsureNotReadOnly(string file)
		{
			if (string.IsNullOrWhiteSpace(file))
			{
				throw new ArgumentException("file cannot be null or empty");
			}

			var f = new FileInfo(file);
			if (f.IsReadOnly)
			{
				f.IsReadOnly = false;
			}
		}

		public bool CanLockFile(string file)
		{
			if (string.IsNullOrWhiteSpace(file))
			{
				throw new ArgumentException("file cannot be null or empty");
			}

			try
			{
				// Opening with FileShare.None succeeds only if no other handle has the file open;
				// the handle closes at once, so a true result says nothing about later access.
				using (File.Open(file, FileMode.Open, FileAccess.Read, FileShare.None))
				{
				}

				return true;
			}
			catch (IOException ex)
			{
				// see http://msdn.microsoft.com/en-us/library/windows/desktop/ms681390(v=vs.85).aspx
				// for complete list of system error codes
				// see http://msdn.microsoft.com/zh-cn/library/k5fwa9c3.aspx for class Marshal
				if (Marshal.GetLastWin32Error() == 32 /*32: "There is a sharing violation."*/)
					_log.Info("skip " + Path.GetFileName(file) + " because it is used by another process");
				else
					_log.Error(ex);

				// Other IO failures are logged as errors; in either case the file is reported as
				// not lockable.
				return false;
			}
		}
	}
}
