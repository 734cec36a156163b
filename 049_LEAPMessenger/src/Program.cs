using System;
using BrilaTro;
using ElriZa.Services.Contracts.Enums;

namespace LEAPMessenger
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application sets up the hosting LEAP application 
        /// hosting and calls on the MessageService to process the arguments.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // With no arguments the helper exits without initialising anything.
            if (args.Length > 0)
            {
                // The LEAP initialisation needs to be in the main program thread
                AddinAccessable.Initialise(HostApplicationTypes.UnknownApplication);

                MessageService service = new MessageService();
                service.ProcessArguments(args);
            }
        }
    }
}
