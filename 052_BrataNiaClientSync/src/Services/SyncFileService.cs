/*
 * Downloads files from the remote file service to local paths over a proxy channel, copying in 64
 * KB chunks and comparing the written size with the length the service reports. Each call creates
 * a fresh channel and stores it in _comm, so Dispose closes or aborts only the channel from the
 * latest call. For most downloads a ProtocolViolationException switches to a plain HTTP fetch from
 * DownloadFile.aspx under the configured service URL. Any other failure deletes the partial local
 * file and rethrows.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.ServiceModel;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Contracts.DataContracts;
using log4net;
using BrataNia.Contracts.ServiceContracts;


namespace BrataNia.Client.Sync.Services
{
  public class SyncFileService : ISyncFileService, IDisposable
  {
    // ReSharper disable once InconsistentNaming
    private ICommunicationObject _comm;

    /// <summary>
    /// Size of the buffer used by every copy loop; 65536 bytes is 64 KB.
    /// </summary>
    private const int BufferSize = 65536;
    private readonly IContext _context;
    private readonly ILog _log;

    /// <summary>
    /// Passing null makes Context fall back to ContextManager.CurrentContext.
    /// </summary>
    public SyncFileService():this(null)
    {
    }

    public SyncFileService(IContext context)
    {
      _context = context;
      _log = LogManager.GetLogger("SyncFileService");
    }

    private IContext Context
    {
      // Evaluated on every access, so without an injected context the current context is read at
      // call time, not at construction.
      get { return _context ?? ContextManager.CurrentContext; }
    }

    private string FileServiceUrl
    {
      get { return Context.SyncConfiguration.FileService.Url; }
    }

    public void DownloadFile(Guid firmGuid, string remoteFile, string localFile)
    {
      Arguments.EnsureNotNullOrEmpty(remoteFile, "remoteFile can not be null or empty.");
      Arguments.EnsureNotNullOrEmpty(localFile, "localFile can not be null or empty.");
      try
      {
        var fileRequest = new FileRequest
        {
          FirmGuid = firmGuid,
          RelativePath = remoteFile
        };
        var channel = new ProxyFactory().CreateFileServiceProxy();
        _comm = (ICommunicationObject)channel;
        // The reply supplies both the content stream and the expected Length used in the check
        // below.
        var remoteFileStream = channel.GetFile(fileRequest);
        using (var stream = remoteFileStream.FileStream)
        {
          using (var fileStream = File.Open(localFile, FileMode.Create, FileAccess.Write))
          {
            var buffer = new byte[BufferSize];
            int read;
            // Read returns 0 only at end of stream, so the loop copies until the service has sent
            // everything.
            while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
            {
              fileStream.Write(buffer, 0, read);
            }
          }
        }
        var localFileInfo = new FileInfo(localFile);
        // Example: a reported Length of 1000 with 998 bytes on disk throws here; the general catch
        // below then deletes the file and rethrows.
        if (localFileInfo.Length != remoteFileStream.Length)
        {
          throw new DownloadFileException(string.Format("download File {0} failed", remoteFile));
        }
      }
      catch (ProtocolViolationException)
      {
        _log.Info("use web client to download file.");
        // The fallback runs outside the try, so any error it raises goes straight to the caller.
        DownloadFileWebClient(firmGuid, remoteFile, localFile);
      }
      catch
      {
        if (File.Exists(localFile))
        {
          FileHelper.TryDelete(localFile);
        }

        // A bare throw keeps the original exception and its stack trace.
        throw;
      }
    }

    private void DownloadFileWebClient(Guid firmGuid, string remoteFile, string localFile)
    {
      // Example: firm g and remoteFile "x/y.db" give {url}/DownloadFile.aspx?firm=g&file=x/y.db,
      // with remoteFile inserted as is.
      var url = string.Format("{0}/DownloadFile.aspx?firm={1}&file={2}", FileServiceUrl, firmGuid, remoteFile);
      var client = new WebClient();
      client.DownloadFile(url, localFile);
    }

    public string GetContentDatabaseUrl(string filename)
    {
      var channel = new ProxyFactory().CreateFileServiceProxy();
      _comm = (ICommunicationObject)channel;
      // Returns the URL string the service gives for filename; nothing is downloaded here.
      return channel.GetContentDatabaseUrl(filename);
    }

    public void DownloadDocument(Guid firmGuid, string remoteFile, string localFile)
    {
      Arguments.EnsureNotNullOrEmpty(remoteFile, "remoteFile can not be null or empty.");
      Arguments.EnsureNotNullOrEmpty(localFile, "localFile can not be null or empty.");
      try
      {
        var fileRequest = new FileRequest
        {
          FirmGuid = firmGuid,
          RelativePath = Path.Combine("documents", remoteFile),
          CanHandleUrls = true
        };

        var channel = new ProxyFactory().CreateFileServiceProxy();
        _comm = (ICommunicationObject)channel;
        var remoteFileStream = channel.GetDocument(fileRequest);
        // A null stream skips the copy, leaving Url as the only source of content.
        if (remoteFileStream.FileStream != null)
        {
          using (var stream = remoteFileStream.FileStream)
          {
            using (var fileStream = File.Open(localFile, FileMode.Create, FileAccess.Write, FileShare.None))
            {
              var buffer = new byte[BufferSize];
              int read;
              while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
              {
                fileStream.Write(buffer, 0, read);
              }
            }

          }
        }

        // When a Url is present the file is fetched with a GET, and FileMode.Create overwrites
        // anything the stream step wrote.
        if (!String.IsNullOrWhiteSpace(remoteFileStream.Url))
        {

          var remoteFileWebRequest = WebRequest.Create(remoteFileStream.Url);
          remoteFileWebRequest.Method = "GET";

          using (var stream = remoteFileWebRequest.GetResponse().GetResponseStream())
          {
            using (var fileStream = File.Open(localFile, FileMode.Create, FileAccess.Write, FileShare.None))
            {
              var buffer = new byte[BufferSize];
              int read;
              // The null check ends the loop at once if the response has no body stream, leaving
              // an empty file.
              while (stream != null && (read = stream.Read(buffer, 0, buffer.Length)) > 0)
              {
                fileStream.Write(buffer, 0, read);
              }
            }
          }
        }

        var localFileInfo = new FileInfo(localFile);
        // The length check is skipped whenever a Url was given; with only a stream, a mismatch
        // throws and the catch below deletes the file.
        if (localFileInfo.Length != remoteFileStream.Length && String.IsNullOrWhiteSpace(remoteFileStream.Url))
        {
          throw new DownloadFileException(string.Format("download document {0} failed", remoteFile));
        }
      }
      catch (ProtocolViolationException)
      {
        _log.Info("use web client to download file.");
        DownloadDocumentWebClient(firmGuid, remoteFile, localFile);
      }
      catch
      {
        if (File.Exists(localFile))
        {
          FileHelper.TryDelete(localFile);
        }

        throw;
      }
    }

    public void DownloadDocumentWebClient(Guid firmGuid, string remoteFile, string localFile)
    {
      // Same endpoint as DownloadFileWebClient plus entity=document, and remoteFile is passed
      // without the documents prefix.
      string url = string.Format("{0}/DownloadFile.aspx?firm={1}&file={2}&entity=document", FileServiceUrl, firmGuid,
        remoteFile);
      var client = new WebClient();

      client.DownloadFile(url, localFile);
    }


    /// <summary>
    /// Same flow as DownloadFile but through GetDocumentRegister and without argument checks; its
    /// fallback uses the plain file URL with no entity parameter.
    /// </summary>
    public void DownloadDocumentRegistry(Guid firmGuid, string remoteFile, string localFile)
    {
      try
      {
        var fileRequest = new FileRequest
        {
          FirmGuid = firmGuid,
          RelativePath = remoteFile
        };

        var channel = new ProxyFactory().CreateFileServiceProxy();
        _comm = (ICommunicationObject)channel;

        var remoteFileStream = channel.GetDocumentRegister(fileRequest);
        using (var stream = remoteFileStream.FileStream)
        {
          using (var fileStream = File.Open(localFile, FileMode.Create, FileAccess.Write))
          {
            var buffer = new byte[BufferSize];
            int read;
            while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
            {
              fileStream.Write(buffer, 0, read);
            }
          }
        }

        var localFileInfo = new FileInfo(localFile);
        if (localFileInfo.Length != remoteFileStream.Length)
        {
          throw new DownloadFileException(string.Format("download document register file {0} failed", remoteFile));
        }
      }
      catch (ProtocolViolationException)
      {
        _log.Info("use web client to download file.");
        DownloadFileWebClient(firmGuid, remoteFile, localFile);
      }
      catch
      {
        if (File.Exists(localFile))
        {
          FileHelper.TryDelete(localFile);
        }

        throw;
      }
    }

    /// <summary>
    /// Same flow through GetContentApp; like DownloadDocumentRegistry it skips argument checks and
    /// falls back to the plain file URL.
    /// </summary>
    public void DownloadContentApp(Guid firmGuid, string remoteFile, string localFile)
    {
      try
      {
        var fileRequest = new FileRequest
        {
          FirmGuid = firmGuid,
          RelativePath = remoteFile
        };

        var channel = new ProxyFactory().CreateFileServiceProxy();
        _comm = (ICommunicationObject)channel;
        var remoteFileStream = channel.GetContentApp(fileRequest);
        using (var stream = remoteFileStream.FileStream)
        {
          using (var fileStream = File.Open(localFile, FileMode.Create, FileAccess.Write))
          {
            var buffer = new byte[BufferSize];
            int read;
            while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
            {
              fileStream.Write(buffer, 0, read);
            }
          }
        }

        var localFileInfo = new FileInfo(localFile);
        if (localFileInfo.Length != remoteFileStream.Length)
        {
          throw new DownloadFileException(string.Format("download content app file {0} failed", remoteFile));
        }
      }
      catch (ProtocolViolationException)
      {
        _log.Info("use web client to download file.");
        DownloadFileWebClient(firmGuid, remoteFile, localFile);
      }
      catch
      {
        if (File.Exists(localFile))
        {
          FileHelper.TryDelete(localFile);
        }

        throw;
      }
    }

    public void DownloadTables(Guid firmGuid, List<string> tableIds, string localFile)
    {
      // Only null is rejected; an empty list is passed on to the service.
      Arguments.EnsureNotNull(tableIds, "table id list cannot be null or empty");
      Arguments.EnsureNotNullOrEmpty(localFile, "local file cannot be null or empty.");
      try
      {
        var channel = new ProxyFactory().CreateFileServiceProxy();
        _comm = (ICommunicationObject)channel;
        var stream = channel.GetTableFiles(tableIds);
        // FileMode.Create truncates an existing file, and the copied size is not compared with any
        // expected length.
        using (var localStream = File.Open(localFile, FileMode.Create))
        {
          stream.CopyTo(localStream);
        }
      }
      catch (ProtocolViolationException)
      {
        // Unlike the other downloads there is no web client fallback: the file is removed and the
        // exception rethrown.
        _log.Info("Your current ISP dose not support HTTP 1.1");
        if (File.Exists(localFile))
        {
          FileHelper.TryDelete(localFile);
        }

        throw;
      }
      catch
      {
        if (File.Exists(localFile))
        {
          FileHelper.TryDelete(localFile);
        }

        throw;
      }
    }

    public void Dispose()
    {
      if (_comm == null)
      {
        return;
      }

      // Close is called only on an opened channel; any other state, such as Faulted, gets Abort,
      // since Close on a faulted channel throws.
      if (_comm.State == CommunicationState.Opened)
      {
        _comm.Close();
      }
      else
      {
        _comm.Abort();
      }
    }
  }
}
