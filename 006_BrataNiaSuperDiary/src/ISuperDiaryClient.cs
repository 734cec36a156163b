/*
 * Declares the calls a diary API client offers on top of IApiClient. Appointments and tasks can be
 * created or updated, deleted, detached from a matter and read for a matter, and matters can be
 * told their critical dates changed. Every call takes a token string as its first argument.
 */
using Leap.Common.ApiClient;
using Microsoft.Extensions.Options;
using BrataNia.SuperDiary.Models;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace BrataNia.SuperDiary
{
    public interface ISuperDiaryClient: IApiClient
    {
        Task<PostSuperDiaryAppointmentResponse> CreateOrUpdateAppointmentAsync(string token, SuperDiaryAppointment appointment);
        Task DeleteAppointmentAsync(string token, Guid appointmentId);
        Task RemoveAppointmentFromMatterAsync(string token, Guid appointmentId);
        /// <summary>
        /// Unlike the other matter calls, this one takes a request model rather than a bare id.
        /// </summary>
        Task AssignAppointmentToMatterAsync(string token, AssignSuperDiaryAppointmentToMatter bodyContent);
        Task<PostSuperDiaryTaskResponse> CreateOrUpdateTaskAsync(string token, SuperDiaryTask task);
        Task DeleteTaskAsync(string token, Guid taskId);
        Task RemoveTaskFromMatterAsync(string token, Guid taskId);
        Task<SuperDiaryAppointmentsAndTasks> GetAppointmentsAndTasksAsync(string token, Guid matterId);
        Task NotifyCriticalDatesChangedAsync(string token, Guid matterId, List<SuperDiaryCriticalDate> criticalDates);
    }
}
