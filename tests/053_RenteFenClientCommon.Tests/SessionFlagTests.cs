using System;
using System.IO;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using Xunit;

namespace RenteFenClientCommon.Tests
{
    /// <summary>
    /// A token refresh error flags the saved session for sign-in, as 052's state manager does.
    /// </summary>
    public class SessionFlagTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "rf053f-" + Guid.NewGuid().ToString("N"));

        public SessionFlagTests() => Directory.CreateDirectory(_folder);

        [Fact]
        public void FlaggingWithoutASavedSession_DoesNothing_AndASavedOneIsFlagged()
        {
            var tracker = new SessionTracker(_folder);
            tracker.FlagSessionForAuth(DateTimeOffset.Now);
            Assert.Null(tracker.GetSession());

            tracker.SaveSession(new LogOnSession { FirmId = Guid.NewGuid(), InstanceId = Guid.NewGuid(), UserId = Guid.NewGuid(), UserDataPath = _folder });
            tracker.FlagSessionForAuth(DateTimeOffset.Now);
            Assert.NotNull(tracker.GetSession().NeedAuth);
        }

        public void Dispose() => Directory.Delete(_folder, true);
    }
}
