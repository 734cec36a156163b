using System;
using System.IO;
using System.Runtime.Serialization;
using BrataNia.Contracts.DataContracts;
using Xunit;

namespace BrataNiaContracts.Tests
{
    public class ContractTests
    {
        [Fact]
        public void XmlSyncData_CrossesTheWireAsSyncData_AndGivesBackItsRecord()
        {
            var matterId = Guid.NewGuid();
            var sent = new XmlSyncData { Id = matterId, Type = SyncDataType.Matter, SyncXml = "<Matter><No>M-1</No></Matter>" };
            var serializer = new DataContractSerializer(typeof(SyncData));
            var stream = new MemoryStream();
            serializer.WriteObject(stream, sent);
            stream.Position = 0;

            var received = (XmlSyncData)serializer.ReadObject(stream);

            Assert.Equal(matterId, received.Id);
            Assert.Equal(SyncDataType.Matter, received.Type);
            Assert.Equal("M-1", received.GetXml().Element("No").Value);
        }

        [Fact]
        public void AccessTokenMetaInfo_ReadsTheClientDetails_AndToleratesMissingOnes()
        {
            var meta = new AccessTokenMetaInfo("<Meta><MachineName>PC-7</MachineName><Version>6.1</Version><Environment><RunMode>Test</RunMode></Environment></Meta>");

            Assert.Equal("PC-7", meta.MachineName);
            Assert.Equal("6.1", meta.CurrentVersion);
            Assert.Null(meta.DomainName);
            Assert.Equal("Test", meta.ClientEnviornment.Element("RunMode").Value);
        }
    }
}
