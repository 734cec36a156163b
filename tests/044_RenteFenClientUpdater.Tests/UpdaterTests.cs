using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

namespace RenteFen.ClientUpdater.Tests
{
    public class UpdaterTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "ccupdater-" + Guid.NewGuid().ToString("N"));
        private static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ccUpdater.exe");
        private static readonly string LogFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updater.log");

        public UpdaterTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        // Starts the updater as 052 does (ccUpdater.exe svc [src dest]) and returns its log, or null if it wrote none.
        private static string Run(params string[] args)
        {
            File.Delete(LogFile);
            string line = "\"" + Exe + "\"";
            foreach (string a in args)
                line += " \"" + a + "\"";
            Process.Start(new ProcessStartInfo("mono", line) { UseShellExecute = false }).WaitForExit();
            return File.Exists(LogFile) ? File.ReadAllText(LogFile) : null;
        }

        [Fact]
        public void HandlesItsArgumentsBeforeTouchingTheService()
        {
            Assert.Contains("Usage : svcname sourcedir destdir", Run());
            Assert.Null(Run("RenmeNiaXE", _dir));

            string missing = Path.Combine(_dir, "missing");
            File.WriteAllText(Path.Combine(_dir, "a.dll"), "old");
            string log = Run("RenmeNiaXE", missing, _dir);
            Assert.Contains("args: [RenmeNiaXE] [" + missing + "] [" + _dir + "] ", log);
            Assert.Contains(missing + " does not exist.", log);
            Assert.DoesNotContain("[ERROR]", log);
            Assert.Equal("old", File.ReadAllText(Path.Combine(_dir, "a.dll")));
        }

        [Fact]
        public void CopiesTheUpdatesTopLevelFilesOverTheOldOnes()
        {
            // Under Mono the service stop before the copy throws (no service control here), so the
            // copy step is called directly.
            string source = Path.Combine(_dir, "update"), dest = Path.Combine(_dir, "client");
            Directory.CreateDirectory(Path.Combine(source, "sub"));
            Directory.CreateDirectory(dest);
            File.WriteAllText(Path.Combine(source, "a.dll"), "new");
            File.WriteAllText(Path.Combine(source, "sub", "b.dll"), "nested");
            File.WriteAllText(Path.Combine(dest, "a.dll"), "old");

            Assembly.LoadFrom(Exe).GetType("RenteFen.ClientUpdater.Program")
                .GetMethod("CopyFiles", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { source, dest });

            Assert.Equal("new", File.ReadAllText(Path.Combine(dest, "a.dll")));
            Assert.False(Directory.Exists(Path.Combine(dest, "sub")));
        }
    }
}
