using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace PermissionCheck.Tests
{
    public class PermissionCheckTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "permcheck-" + Guid.NewGuid().ToString("N"));

        public PermissionCheckTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        // Runs the program from _dir (it reads FolderPaths.xml and writes PermLog.txt there) and presses Enter.
        private string Run()
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PermissionCheck.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, WorkingDirectory = _dir
            };
            using (Process p = Process.Start(psi))
            {
                p.StandardInput.WriteLine();
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }

        private static void Shell(string command) => Process.Start(new ProcessStartInfo("sh", "-c \"" + command + "\"") { UseShellExecute = false }).WaitForExit();

        [Fact]
        public void LogsEverySubfolderThatCannotBeWrittenAndMissingRoots()
        {
            string root = Path.Combine(_dir, "root"), locked = Path.Combine(root, "b");
            Directory.CreateDirectory(Path.Combine(root, "a", "a1"));
            Directory.CreateDirectory(locked);
            File.WriteAllText(Path.Combine(_dir, "FolderPaths.xml"),
                "<FolderPaths><DirectPath><Path>" + root + "</Path><Path>" + Path.Combine(_dir, "missing") + "</Path></DirectPath></FolderPaths>");
            // Read-only for a plain user; root needs the immutable flag.
            Shell("chmod 555 '" + locked + "'; [ $(id -u) = 0 ] && chattr +i '" + locked + "'");
            string output;
            try
            {
                output = Run();
            }
            finally
            {
                Shell("chattr -i '" + locked + "' 2>/dev/null; chmod 755 '" + locked + "'");
            }

            Assert.Contains("Log Created: PermLog.txt", output);
            string log = File.ReadAllText(Path.Combine(_dir, "PermLog.txt"));
            Assert.Contains("---- Unable to Access Directory: " + locked + Environment.NewLine + "Directories without access: 1", log);
            Assert.Contains("---- Directory not found: " + Path.Combine(_dir, "missing") + Environment.NewLine + "Directories without access: 1", log);
            Assert.Empty(Directory.GetFiles(Path.Combine(root, "a", "a1")));
        }

        [Fact]
        public void StopsBeforeCheckingWhenTheFolderListIsMissing()
        {
            Assert.Contains("while reading folder path XML.", Run());
            Assert.False(File.Exists(Path.Combine(_dir, "PermLog.txt")));
        }
    }
}
