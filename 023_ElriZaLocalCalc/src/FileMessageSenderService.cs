/*
 * Delivers a message by writing it as a .json file, named after its id, into the send folder,
 * replacing any existing file of that name.
 */
using ElriZa.LocalCalc.Contracts;
using System.IO;
using System.IO.Pipes;

namespace ElriZa.LocalCalc
{
    public class FileMessageSenderService : IMessageSender
    {
        /// <summary>
        /// The constructor replaces this default.
        /// </summary>
        public string SendPath { get; set; } = @"C:\ProgramData\Northwind Desk\Cloud\CDE\Calc\Request";

        public FileMessageSenderService(string sendPath)
        {
            this.SendPath = sendPath;
        }

        public void Send(string id, string message)
        {
            var fullNameNoExt = Path.Combine(SendPath, id + ".json");
            File.WriteAllText(fullNameNoExt, message);
        }
    }
}
