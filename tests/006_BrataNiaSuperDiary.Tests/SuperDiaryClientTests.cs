using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using BrataNia.SuperDiary;
using BrataNia.SuperDiary.Models;
using Leap.Common.ApiClient;
using Microsoft.Extensions.DependencyInjection;
using MatterWebApis;
using Xunit;

namespace BrataNiaSuperDiary.Tests
{
    public class SuperDiaryClientTests : IDisposable
    {
        private readonly MatterWebApiServer _server;
        private readonly ISuperDiaryClient _client;
        private readonly string _file = Path.Combine(Path.GetTempPath(), "diary-" + Guid.NewGuid().ToString("N") + ".txt");

        public SuperDiaryClientTests()
        {
            _server = new MatterWebApiServer();
            // As the sync service registers it, with the diary URL from its settings.
            var services = new ServiceCollection();
            services.AddLeapApiClient<ISuperDiaryClient, SuperDiaryClient, SuperDiaryClientOptions>(opt => opt.ServiceUrlBase = new Uri(_server.BaseUrl + "diary/"));
            _client = services.BuildServiceProvider().GetRequiredService<ISuperDiaryClient>();
            File.WriteAllText(_file, "agenda");
        }

        [Fact]
        public async Task Appointment_WithAFileAttachment_IsSavedAndListedForItsMatter()
        {
            var matterId = Guid.NewGuid();
            var attachment = new SuperDiaryAttachment { Name = "agenda.txt", Type = SuperDiaryAttachmentType.File, FilePath = _file };
            var appointment = new SuperDiaryAppointment
            {
                AppointmentId = Guid.NewGuid(), Subject = "Settlement", MatterId = matterId,
                StartDate = new DateTime(2026, 12, 15, 9, 0, 0), EndDate = new DateTime(2026, 12, 15, 10, 0, 0),
                Attendees = new List<SuperDiaryAppointment.User>(), Attachments = new List<SuperDiaryAttachment> { attachment }
            };

            var saved = await _client.CreateOrUpdateAppointmentAsync("token", appointment);

            Assert.NotNull(attachment.Id);
            Assert.Equal("agenda", System.Text.Encoding.UTF8.GetString(_server.Diary.Attachments[attachment.Id.Value].Item2));
            Assert.Empty(saved.FailedAttachments);
            var events = await _client.GetAppointmentsAndTasksAsync("token", matterId);
            Assert.Equal("Settlement", events.Appointments.Single().Subject);
            Assert.Equal(saved.SuperDiaryAppointmentId, events.Appointments.Single().SuperDiaryAppointmentId);

            attachment.Delete = true;
            await _client.CreateOrUpdateAppointmentAsync("token", appointment);
            Assert.Empty(_server.Diary.Attachments);
            Assert.Empty(appointment.Attachments);

            await _client.DeleteAppointmentAsync("token", appointment.AppointmentId);
            Assert.Empty((await _client.GetAppointmentsAndTasksAsync("token", matterId)).Appointments);
        }

        [Fact]
        public async Task DeletingAnUnknownAppointment_Throws()
        {
            await Assert.ThrowsAnyAsync<Exception>(() => _client.DeleteAppointmentAsync("token", Guid.NewGuid()));
        }

        public void Dispose()
        {
            _server.Dispose();
            File.Delete(_file);
        }
    }
}
