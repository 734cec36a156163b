// Stand-in for the desktop program's local calculation engine: serves the engine on the pipes and folders named
// on the command line until Enter is pressed.
using System;
using System.Collections.Generic;

namespace LocalCalcEngine
{
    public static class Program
    {
        /// <summary>LocalCalcEngine [--pipe NAME] [--http-pipe NAME] [--folders REQUESTDIR RESPONSEDIR] [--matters DIR]</summary>
        public static void Main(string[] args)
        {
            var engine = new CalcEngine();
            var servers = new List<IDisposable>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--pipe": servers.Add(new PipeServer(engine, args[++i], true)); break;
                    case "--http-pipe": servers.Add(new PipeServer(engine, args[++i], false)); break;
                    case "--folders": servers.Add(new FolderServer(engine, args[++i], args[++i])); break;
                    case "--matters": engine.MattersFolder = args[++i]; break;
                }
            }
            Console.WriteLine("Calculation engine ready: " + string.Join(" ", args));
            Console.ReadLine();
            servers.ForEach(s => s.Dispose());
        }
    }
}
