/*
 * Reads a directory path and an expiry name from the command line, validates the name against
 * Globals.ExpiryDate and stores both values in Globals. It then passes them to FolderCleanUp and
 * ends the process once that call returns. SetGlobals does all of the parsing and must fill
 * Globals before the cleanup call reads them.
 */
using System;
using System.Linq;
using LEAPCleapUp;
using LEAPCleapUp.Helpers;
using ElriZa.Services.Logging;

namespace LEAPCleanUp
{

    public class Program
    {
        private static ILogger _logger;

        private static void Main(string[] args)
        {
            _logger = LoggerFactory.Create<Program>();
            _logger.Debug("LEAP CleanUp: Started");

            // Any argument count other than two logs a usage hint and ends the process with exit
            // code 0, so args[0] and args[1] below always exist.
            if (args.Length != 2)
            {
                _logger.Debug("Invalid parameter count, example: LEAPCleanUp.exe c:\\DirectoryToClean TwoWeeks ");
                Environment.Exit(0);
            }

            foreach (var arg in args)
            {
                _logger.Debug($"Command Line Arg: {arg}");
            }

            SetGlobals(args[0], args[1]);
        }

        public static void SetGlobals(string directoryInfo, string fileExpiryDate)
        {
            try
            {
                // Lowercasing gives a case-insensitive match against the all-lowercase enum names:
                // "TwoWeeks" becomes "twoweeks" and passes, while "2" or "fortnight" fail, so
                // Enum.Parse only receives a known name.
                bool expiryExists = Enum.GetNames(typeof(Globals.ExpiryDate)).Contains(fileExpiryDate.ToLower());

                if (expiryExists)
                {
                    Globals.DirectoryInfo = new System.IO.DirectoryInfo(directoryInfo);
                    Globals.FileExpiryDate = (Globals.ExpiryDate)Enum.Parse(typeof(Globals.ExpiryDate), fileExpiryDate.ToLower());
                }
                else
                {
                    throw new ApplicationException(
                        $"ExpiryDate ({fileExpiryDate}) not found, available options: oneweek, twoweeks, onemonth, sixmonths, never.");
                }
                LEAPCleapUp.LEAPCleanUp.FolderCleanUp(Globals.DirectoryInfo, Globals.FileExpiryDate);
                _logger.Debug(
                    "Closing LEAPCleanUp.");
                Environment.Exit(0);
            }
            catch (Exception e)
            {
                // Failures such as a bad expiry name or a path DirectoryInfo rejects are logged
                // and swallowed here, Environment.Exit is skipped, and Main simply returns.
                _logger.Error(e,
                    $"Error whilst setting the DirectoryInfo and ExpiryDate. Error: {e.Message}");
            }
        }
    }
}
