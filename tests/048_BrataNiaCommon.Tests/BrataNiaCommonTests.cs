using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using Xunit;

namespace BrataNiaCommon.Tests
{
    public class BrataNiaCommonTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "bn048-" + Guid.NewGuid().ToString("N"));

        public BrataNiaCommonTests()
        {
            Directory.CreateDirectory(_folder);
        }

        [Fact]
        public void ZipAndUnzip_AsTheSyncClientReadsADownloadedPackage()
        {
            var source = Directory.CreateDirectory(Path.Combine(_folder, "src")).FullName;
            File.WriteAllText(Path.Combine(source, "suburbs.xml"), "<Suburbs><Suburb>Sydney</Suburb></Suburbs>");
            File.WriteAllText(Path.Combine(source, "notes.txt"), "not a table");
            ICompressionService compression = new CompressionService();
            var zip = Path.Combine(_folder, "package.zip");

            Assert.True(compression.Zip(zip, source, "*.xml"));
            Assert.Equal(new[] { "suburbs.xml" }, compression.GetEntries(zip).ToArray());

            var target = Directory.CreateDirectory(Path.Combine(_folder, "out")).FullName;
            File.WriteAllText(Path.Combine(target, "suburbs.xml"), "old");
            Assert.True(compression.Unzip(zip, target, true));
            Assert.Equal("Sydney", XElement.Load(Path.Combine(target, "suburbs.xml")).Element("Suburb").Value);

            Assert.False(compression.Unzip(Path.Combine(_folder, "missing.zip"), target, true));
        }

        [Fact]
        public void LockedXmlFile_IsSavedAndReadWithTypedValues()
        {
            var file = Path.Combine(_folder, "request.xml");
            var xml = new XElement("Request");
            xml.AddOrUpdate("RequestId", Guid.Empty);
            xml.AddOrUpdate("Timeout", TimeSpan.FromMinutes(90));
            xml.AddOrUpdate("Retries", (short)3);
            xml.AddOrUpdateAttr("Version", 7L);

            Assert.True(xml.ExclusiveSave(file));
            var read = XmlFile.ExclusiveRead(file);

            Assert.Equal(Guid.Empty, read.Get<Guid>("RequestId"));
            Assert.Equal(TimeSpan.FromMinutes(90), read.Get<TimeSpan>("Timeout"));
            Assert.Equal((short)3, read.Get<short>("Retries"));
            Assert.Null(read.GetOptional<short?>("Missing"));
            Assert.Equal(7L, read.GetAttr<long>("Version"));
        }

        [Fact]
        public void AFileHeldByAnotherHandle_IsNeitherReadNorDeleted()
        {
            var file = Path.Combine(_folder, "held.xml");
            new XElement("Held").Save(file);
            using (File.Open(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
            {
                Assert.Null(XmlFile.ExclusiveRead(file));
                Assert.False(new XElement("Other").ExclusiveSave(file));
            }
            Assert.True(FileHelper.TryDelete(file));
            Assert.False(File.Exists(file));
            Assert.True(FileHelper.TryDeleteOnce(file));
        }

        public void Dispose()
        {
            Directory.Delete(_folder, true);
        }
    }
}
