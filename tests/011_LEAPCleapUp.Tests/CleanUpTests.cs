using System;
using System.Diagnostics;
using System.IO;
using LEAPCleapUp.Helpers;
using Xunit;

namespace LEAPCleanUp.Tests
{
    public class CleanUpTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "cleanup-" + Guid.NewGuid().ToString("N"));

        public void Dispose() => Directory.Delete(_root, true);

        private string MakeFile(string relative, int daysSinceAccess)
        {
            string path = Path.Combine(_root, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, "x");
            File.SetLastAccessTime(path, DateTime.Now.AddDays(-daysSinceAccess));
            return path;
        }

        private static void Run(params string[] args)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LEAPCleanUp.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args)) { UseShellExecute = false };
            using (Process p = Process.Start(psi))
            {
                p.WaitForExit(60000);
                Assert.Equal(0, p.ExitCode);
            }
        }

        [Fact]
        public void Program_DeletesFilesNotAccessedWithinThePeriod_AndNothingForAnUnknownPeriod()
        {
            string oldTop = MakeFile("old.txt", 20);
            string newTop = MakeFile("new.txt", 1);
            string oldLeaf = MakeFile(Path.Combine("matter", "old.doc"), 20);
            string oldDeep = MakeFile(Path.Combine("a", "b", "old.pdf"), 20);
            string monthOld = MakeFile(Path.Combine("a", "b", "month.pdf"), 40);

            Run("\"" + _root + "\"", "fortnight");
            Assert.True(File.Exists(oldTop) && File.Exists(oldLeaf) && File.Exists(monthOld));

            Run("\"" + _root + "\"", "onemonth");
            Assert.False(File.Exists(monthOld));
            Assert.True(File.Exists(oldDeep));

            Run("\"" + _root + "\"", "TwoWeeks");
            Assert.False(File.Exists(oldTop));
            Assert.False(File.Exists(oldLeaf));
            Assert.False(File.Exists(oldDeep));
            Assert.True(File.Exists(newTop));
        }

        [Fact]
        public void FolderCleanUp_SkipsAFileInUseInALeafFolder()
        {
            string inUse = MakeFile(Path.Combine("matter", "open.doc"), 20);
            string free = MakeFile(Path.Combine("matter", "closed.doc"), 20);

            using (new FileStream(inUse, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
            {
                LEAPCleapUp.LEAPCleanUp.FolderCleanUp(new DirectoryInfo(_root), Globals.ExpiryDate.oneweek);
            }

            Assert.True(File.Exists(inUse));
            Assert.False(File.Exists(free));
        }

        [Fact]
        public void FolderCleanUp_GoesOnToTheNextLeafFolderWhenAFileCannotBeDeleted()
        {
            Directory.CreateDirectory(Path.Combine(_root, "a"));
            Directory.CreateDirectory(Path.Combine(_root, "b"));
            DirectoryInfo[] leaves = new DirectoryInfo(_root).GetDirectories(); // the order FolderCleanUp takes them in
            string locked = MakeFile(Path.Combine(leaves[0].Name, "locked.doc"), 20);
            string next = MakeFile(Path.Combine(leaves[1].Name, "old.doc"), 20);

            Process.Start("chattr", "+i \"" + locked + "\"").WaitForExit(); // a file that cannot be deleted
            try
            {
                LEAPCleapUp.LEAPCleanUp.FolderCleanUp(new DirectoryInfo(_root), Globals.ExpiryDate.oneweek);
            }
            finally
            {
                Process.Start("chattr", "-i \"" + locked + "\"").WaitForExit();
            }

            Assert.True(File.Exists(locked));
            Assert.False(File.Exists(next));
        }
    }
}
