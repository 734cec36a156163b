using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Threading;
using System.Xml.Linq;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;
using BrataNia.Contracts.DataContracts;
using Xunit;

namespace BrataNia.Client.Sync.Tests
{
    /// <summary>
    /// Parts of the sync library used on their own, without the service.
    /// </summary>
    public class SyncLibraryTests
    {
        /// <summary>
        /// Stands in for a repository interface and keeps the first argument of every call.
        /// </summary>
        private class Recorder<T> : RealProxy
        {
            public readonly List<object> Saved = new List<object>();

            public Recorder() : base(typeof(T)) { }

            public T Object => (T)GetTransparentProxy();

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                if (call.ArgCount > 0) Saved.Add(call.Args[0]);
                return new ReturnMessage(null, null, 0, call.LogicalCallContext, call);
            }
        }

        [Theory]
        [InlineData("<Layouts/>", 0)]
        [InlineData("<Layouts><Layout><Id>1</Id></Layout><Layout><Id>2</Id></Layout></Layouts>", 2)]
        public void BaseDataSavesEveryLayoutAndTheSectionsAfterThem(string layouts, int layoutCount)
        {
            var layoutRepo = new Recorder<ILayoutRepository>();
            var suburbRepo = new Recorder<ISuburbRepository>();
            var handlerType = typeof(SyncFileHandler).Assembly.GetType("BrataNia.Client.Sync.Handler.BaseDataSyncFileHandler");
            var handler = (SyncFileHandler)Activator.CreateInstance(handlerType,
                new Recorder<ICommonLeapDataRepository>().Object, new Recorder<INamedItemRepository>().Object, suburbRepo.Object,
                layoutRepo.Object, new Recorder<IStaffRepository>().Object, new Recorder<IStaffSignatureRepository>().Object);
            var file = Path.GetTempFileName();
            File.WriteAllText(file, "<Sync Type=\"BaseData\">" + layouts + "<Suburbs Name=\"Australia\" Version=\"1\"/></Sync>");

            handler.Handle(new SyncFile(file).SetSyncType(SyncDataType.BaseData));

            Assert.Equal(layoutCount, layoutRepo.Saved.Count);
            Assert.Single(suburbRepo.Saved);
        }

        [Fact]
        public void RemovingAMissingDocumentFromItsMatterListAnswersFailureOnly()
        {
            var responses = new Recorder<IResponseManager>();
            var assembly = typeof(SyncFileHandler).Assembly;
            var request = (Request)Activator.CreateInstance(assembly.GetType("BrataNia.Client.Sync.Requests.RemoveFromMatterDocListRequest"));
            request.LoadFromXml(new XElement("Request", new XAttribute("Action", "RemoveFromList"), new XElement("RequestId", Guid.NewGuid()),
                new XElement("InstanceGuid", Guid.NewGuid()), new XElement("UserId", Guid.NewGuid()), new XElement("FirmId", Guid.NewGuid()),
                new XElement("RequestDate", DateTime.UtcNow.ToString("s")),
                new XElement("RequestItems", new XAttribute("Type", "Document"), new XElement("RequestItem", new XAttribute("Id", Guid.NewGuid())))));
            var handler = Activator.CreateInstance(assembly.GetType("BrataNia.Client.Sync.Requests.RemoveFromMatterDocListRequestHandler"),
                responses.Object, new Recorder<IMatterRepository>().Object, new Recorder<IDocumentRepository>().Object);

            handler.GetType().GetMethod("Handle").Invoke(handler, new object[] { request });

            Assert.Equal(RequestActionResult.Failure, ((Response)Assert.Single(responses.Saved)).Result);
        }

        private class CountingTask : MutuallyExclusiveRecurringTask
        {
            public int Runs;

            public CountingTask() : base(new object()) { }

            protected override void DoTask(object state) => Interlocked.Increment(ref Runs);
        }

        [Fact]
        public void StoppedTaskDoesNotRunAgain()
        {
            var task = new CountingTask();
            task.Start(60000, 60000).Stop();
            Thread.Sleep(500);
            task.Dispose();

            Assert.Equal(0, task.Runs);
        }

        [Fact]
        public void PrecedentWithGuidIdIsReplacedNotAddedTwice()
        {
            var list = new PrecedentList(new XElement("Precedents", new XAttribute("ProfileId", "P1")));
            var id = "1b4e28ba-2fa1-11d2-883f-0016d3cca427";

            list.AddOrReplaceEntry(new PrecedentListEntry(new XElement("Precedent", new XElement("PrecedentId", id), new XElement("Name", "Old")), "P1"));
            list.AddOrReplaceEntry(new PrecedentListEntry(new XElement("Precedent", new XElement("PrecedentId", id), new XElement("Name", "New")), "P1"));

            Assert.Equal("New", Assert.Single(list.PrecedentListEntries).Name);
        }

        [Fact]
        public void SuburbInVictoriaHasItsState()
        {
            var suburb = new Suburb(new XElement("Suburb", new XElement("Name", "Geelong"), new XElement("State", "VIC")));

            Assert.Equal("VIC", suburb.State.ToString());
        }
    }
}
