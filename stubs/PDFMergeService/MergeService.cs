// Stand-in for the PDF merge web service (the DNSConfig.xml PDFMergeServiceURL), with only the call the parts
// make: api/MergePlugin, Bearer token required. A plugin fills a PDF form with a matter's data, kept in the
// data folder as <plugin>\<matterId>.xml (form data XML); GET takes the stored document <documentId>.pdf from
// documents\, POST the PDF sent in the body. The answer is the filled PDF.
using System;
using System.IO;
using System.Net;
using System.Threading;
using PDFMergerLibrary;

namespace PDFMergeService
{
    public class MergeService
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string dataFolder;

        public MergeService(int port, string dataFolder)
        {
            this.dataFolder = dataFolder;
            Url = $"http://127.0.0.1:{port}/";
            listener.Prefixes.Add(Url);
        }

        public string Url { get; }

        public void Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Stop();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (HttpListenerException)
                {
                    return;
                }

                try
                {
                    Handle(context.Request, context.Response);
                }
                catch (Exception ex)
                {
                    Answer(context.Response, 500, ex.Message);
                }
            }
        }

        private void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            if (!request.Url.AbsolutePath.TrimEnd('/').Equals("/api/MergePlugin", StringComparison.OrdinalIgnoreCase))
            {
                Answer(response, 404, "Not Found");
                return;
            }

            var auth = request.Headers["Authorization"] ?? "";
            if (!auth.StartsWith("Bearer ") || auth.Substring(7).Trim().Length == 0)
            {
                Answer(response, 401, "Unauthorized");
                return;
            }

            string matterId = request.QueryString["matterId"], plugin = request.QueryString["pluginName"];
            var data = Path.Combine(dataFolder, Path.GetFileName(plugin ?? ""), Path.GetFileName(matterId ?? "") + ".xml");
            if (!File.Exists(data))
            {
                Answer(response, 404, "Matter data not found");
                return;
            }

            var work = Path.Combine(Path.GetTempPath(), "PDFMergeService", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(work);
            try
            {
                var source = Path.Combine(work, "source.pdf");
                if (request.HttpMethod == "POST")
                {
                    using (var file = File.Create(source))
                    {
                        request.InputStream.CopyTo(file);
                    }
                }
                else
                {
                    var document = Path.Combine(dataFolder, "documents", Path.GetFileName(request.QueryString["documentId"] ?? "") + ".pdf");
                    if (!File.Exists(document))
                    {
                        Answer(response, 404, "Document not found");
                        return;
                    }

                    File.Copy(document, source);
                }

                var merged = Path.Combine(work, "merged.pdf");
                PDFMerger.MergePDF(source, data, merged);
                Console.WriteLine($"{request.HttpMethod} merged matter {matterId} with {plugin}");
                var bytes = File.ReadAllBytes(merged);
                response.ContentType = "application/pdf";
                response.ContentLength64 = bytes.Length;
                response.OutputStream.Write(bytes, 0, bytes.Length);
                response.Close();
            }
            finally
            {
                Directory.Delete(work, true);
            }
        }

        private static void Answer(HttpListenerResponse response, int status, string reason)
        {
            response.StatusCode = status;
            response.StatusDescription = reason;
            response.Close();
        }
    }
}
