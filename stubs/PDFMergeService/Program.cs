// Stand-in for the PDF merge web service: `PDFMergeService.exe <port> <dataFolder>` serves it on 127.0.0.1
// until Enter (or the end of its input).
using System;

namespace PDFMergeService
{
    static class Program
    {
        static void Main(string[] args)
        {
            var service = new MergeService(int.Parse(args[0]), args[1]);
            service.Start();
            Console.WriteLine("Listening on " + service.Url);
            Console.ReadLine();
            service.Stop();
        }
    }
}
