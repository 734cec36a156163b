using System;
using static ElriZa.Services.SuperDiary.SuperDiaryAPIService;


namespace ElriZa.Services.SuperDiary
{
    //Publically exposed API

    public interface ISuperDiaryAPIService
    {


        bool SubscribeToTaskNotifications(string apiURL, string accessToken);

        SuperDiaryAppointmentResponse CreateAppointment(string apiURL, SuperDiaryAppointmentRequest appointmentRequest, string accessToken);
        SuperDiaryTodoResponse CreateTask(string apiURL, SuperDiaryTaskRequest todoRequest, string accessToken);
        string UploadAttachment(string apiURL, string accessToken, byte[] fileByteContent, string fileName);
        bool AssignAppointmentToMatter(string apiURL, string email, string calendarName, string iCalUId, string matterId, string matterNumber, string appointmentGuid, string appointmentTimeZone, string accessToken);
        SuperDiaryAppointmentResponse RemoveAppointment(string apiURL, string appointmentGuid, bool preserveAppointment, string accessToken);
        bool ChangeMatter(string apiURL, string matterId, string matterNumber, string appointmentGuid, string accessToken);
        SuperDiaryTodoResponse RemoveTaskFromMatter(string apiURL, string todoGuid, string accessToken);
        bool SubscribeToNotifications(string apiURL, string type, string accessToken);
        bool PreSaveAppointmentToMatter(string apiURL, string email, string calendarName, string iCalUId, string matterId, string matterNumber, string appointmentGuid, string appointmentTimeZone, string subject, DateTime startDate, DateTime endDate, string criticaldateId, bool isBillable, string onlineMeetingUrl, string accessToken);
        /// <summary>
        /// startDate is nullable here, unlike the DateTime pair in PreSaveAppointmentToMatter, and
        /// delegationState is an int.
        /// </summary>
        bool PreSaveTaskToMatter(string apiURL, string matterId, string matterNumber, string todoGuid, string clientGuid, string leapDueDateXML, string precedentName, string precedentId, bool isRemoved, string assignedTaskFlag, string taskTimeZone, bool isBillable, string subject, DateTime? startDate, string ownerEmail, int delegationState, string accessToken);
        bool DelegateTodo(string apiURL, string clientGuid, string email, string accessToken);
        /// <summary>
        /// isDelegated is nullable and comes after accessToken, breaking the token-last order of
        /// most calls.
        /// </summary>
        bool UpdateTaskProperties(string apiURL, string matterId, string matterNumber, string clientGuid, string leapDueDateXML, string precedentName, string precedentId, bool isBillable, string accessToken, bool? isDelegated);
        SuperdiaryLinkStatusResponse GetSuperdiaryLinkStatus(string apiURL, string email, string accessToken);
    }
}
