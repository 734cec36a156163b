/*
 * Wraps the diary API's HTTP endpoints as synchronous calls. Each method builds a fresh RestSharp
 * client from the caller's base URL, appends a relative resource path, and applies the shared
 * default headers through ApiRequestHelper using the injected token service and the caller's
 * access token. Bodies are either the request models or anonymous objects whose property names
 * become the JSON keys. On failure a method logs and throws the response's ErrorException; on
 * success it logs status and content, then returns true or deserializes the content with
 * Newtonsoft.Json. The logger and token service are the only state kept between calls.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using RestSharp;
using System;

namespace ElriZa.Services.SuperDiary
{
    public class SuperDiaryAPIService : ISuperDiaryAPIService
    {
        /// <summary>
        /// Created by LoggerFactory in the constructor rather than injected, tagged with this
        /// class.
        /// </summary>
        private readonly ILogger _logger;
        /// <summary>
        /// Handed to ApiRequestHelper.ApplyDefaultRequestHeaders on every request together with the
        /// per-call access token.
        /// </summary>
        private readonly ITokenService _tokenService;
        public SuperDiaryAPIService(ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<SuperDiaryAPIService>();
            _tokenService = tokenService;
        }
        /// <summary>
        /// Posts the bytes as a multipart upload to the attachments resource under apiURL. The
        /// response content is only logged.
        /// </summary>
        public string UploadAttachment(string apiURL, string accessToken, byte[] fileByteContent, string fileName)
        {
            // Returned unchanged at the end, so a successful upload yields an empty string rather
            // than an id parsed from the response.
            string postResponseFileId = string.Empty;
            string baseURLAttachments = "attachments";

            _logger.Info("UploadAttachment Starting : " + apiURL + "/" + baseURLAttachments);

            // A new client per call, with apiURL as the base. The relative resource name below is
            // resolved against it, giving apiURL/attachments.
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAttachments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);
            // Set after the default headers are applied, so the request is declared multipart
            // whatever those defaults contain.
            request.AddHeader("Content-Type", "multipart/form-data");

            // Sends the bytes under the form field name content, with fileName as the part's file
            // name.
            request.AddFile("content", fileByteContent, fileName);
            // ExecutePost returns the response instead of throwing on an HTTP error status, which
            // is why success is checked on the next line.
            RestResponse response = client.ExecutePost(request);

            if (!response.IsSuccessful)
            {
                _logger.Debug("UploadAttachment ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                // Failure surfaces to the caller only as this exception. If ErrorException is
                // null, the throw statement raises NullReferenceException instead.
                throw response.ErrorException;
            }
            _logger.Debug("UploadAttachment Finished: " + response.StatusCode.ToString() + " " + response.Content);

            return postResponseFileId;
        }
        /// <summary>
        /// Posts an empty request to the task notification subscription resource. Failure throws,
        /// so the method returns true or throws and never returns false.
        /// </summary>
        public bool SubscribeToTaskNotifications(string apiURL, string accessToken)
        {
            var baseURLTodoNotifications = "todos/notificationsubscribe";

            _logger.Info("SubscribeToTaskNotifications Starting : " + apiURL + "/" + baseURLTodoNotifications);

            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLTodoNotifications);
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);
         
            RestResponse response = client.ExecutePost(request);

            if (!response.IsSuccessful)
            {
                _logger.Debug("SubscribeToTaskNotifications ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }
            _logger.Debug("SubscribeToTaskNotifications Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }
        /// <summary>
        /// The whole appointment request, including attendee and attachment lists, is serialized as
        /// the JSON body. The reply content becomes a SuperDiaryAppointmentResponse.
        /// </summary>
        public SuperDiaryAppointmentResponse CreateAppointment(string apiURL, SuperDiaryAppointmentRequest appointmentRequest, string accessToken)
        {
            string baseURLAppointments = "appointments";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            request.AddJsonBody(appointmentRequest);
            var response = client.ExecutePost(request);

            if (!response.IsSuccessful)
            {
                _logger.Debug("CreateAppointment ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }
            _logger.Debug("CreateAppointment Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return JsonConvert.DeserializeObject<SuperDiaryAppointmentResponse>(response.Content);
        }


        public SuperDiaryTodoResponse CreateTask(string apiURL, SuperDiaryTaskRequest todoRequest, string accessToken)
        {
            string baseURLCreateTask = "todos";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLCreateTask);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            request.AddJsonBody(todoRequest);
            var response = client.ExecutePost(request);

            if (!response.IsSuccessful)
            {
                _logger.Debug("CreateTask ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }
            _logger.Debug("CreateTask Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return JsonConvert.DeserializeObject<SuperDiaryTodoResponse>(response.Content);
        }

        /// <summary>
        /// Links an existing calendar item to a matter. The anonymous object's property names, such
        /// as IcalUid and OrganizerEmail, are the JSON keys the server receives. The method returns
        /// true on success and throws otherwise.
        /// </summary>
        public bool AssignAppointmentToMatter(string apiURL, string email, string calendarName, string iCalUId, string matterId, string matterNumber, string appointmentGuid, string appointmentTimeZone, string accessToken)
        {
            string baseURLAppointments = "appointments/matter";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            var body = new { IcalUid = iCalUId, MatterId = matterId, MatterNo = matterNumber, Id = appointmentGuid, OrganizerEmail = email, CalendarName = calendarName, AppointmentTimeZone = appointmentTimeZone };
            request.AddJsonBody(body);
            var response = client.ExecutePost(request);
            if (!response.IsSuccessful)
            {
                _logger.Debug("AssignAppointmentToMatter ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("AssignAppointmentToMatter Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }

        /// <summary>
        /// Sends DELETE to the matter link of the appointment identified by appointmentGuid in the
        /// path. The request has no body, and the reply is read as a SuperDiaryAppointmentResponse.
        /// </summary>
        public SuperDiaryAppointmentResponse RemoveAppointment(string apiURL, string appointmentGuid, bool preserveAppointment, string accessToken)
        {
            string baseURLAppointments = $"appointments/appointmentguid/{appointmentGuid}/matter";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            var response = client.ExecuteDelete(request);
            if (!response.IsSuccessful)
            {
                _logger.Debug("RemoveAppointment ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("RemoveAppointment Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return JsonConvert.DeserializeObject<SuperDiaryAppointmentResponse>(response.Content);
        }

        /// <summary>
        /// Uses the same path as RemoveAppointment but with PATCH, moving the appointment to
        /// another matter instead of unlinking it.
        /// </summary>
        public bool ChangeMatter(string apiURL, string matterId, string matterNumber, string appointmentGuid, string accessToken)
        {
            var baseURLAppointments = $"appointments/appointmentguid/{appointmentGuid}/matter";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            // The body carries the new matter id and number alongside the path and the default headers.
            var body = new { MatterId = matterId, MatterNo = matterNumber };
            request.AddJsonBody(body);
            var response = client.ExecutePatch(request);

            if (!response.IsSuccessful)
            {
                _logger.Debug("ChangeMatter ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }
            _logger.Debug("ChangeMatter Finished: " + response.StatusCode.ToString() + " " + response.Content);
            // The result is the server's reply parsed as a JSON boolean, so content true returns
            // true and false returns false. Content that is not a boolean makes JsonConvert throw.
            return JsonConvert.DeserializeObject<bool>(response.Content);
        }

        public SuperDiaryTodoResponse RemoveTaskFromMatter(string apiURL, string todoGuid, string accessToken)
        {
            // RemoveTaskFromMatter
            var baseURLAppointments = $"todos/todoguid/{todoGuid}/matter";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            var response = client.ExecuteDelete(request);
            if (!response.IsSuccessful)
            {
                _logger.Debug("SubscribeToNotifications ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("SubscribeToNotifications Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return JsonConvert.DeserializeObject<SuperDiaryTodoResponse>(response.Content);
        }

        public bool SubscribeToNotifications(string apiURL, string type, string accessToken)
        {
            // The type is added as a query string only when it is non-empty. For example, type
            // "mail" gives provider/subscribe?type=mail, while null or "" gives just
            // provider/subscribe.
            var baseURLSubscribe = "provider/subscribe";
            if (!string.IsNullOrEmpty(type))
            {
                baseURLSubscribe +="?type=" + type;
            }

            _logger.Debug("SubscribeToNotifications Starting : " + apiURL + "/" + baseURLSubscribe);

            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLSubscribe);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            RestResponse response = client.ExecutePost(request);

            if (!response.IsSuccessful)
            {
                _logger.Debug("SubscribeToNotifications ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }
            _logger.Debug("SubscribeToNotifications Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }
        /// <summary>
        /// Posts appointment details to the matter presave resource before the appointment is
        /// linked, and returns true on success. On failure it logs at Info level and throws.
        /// </summary>
        public bool PreSaveAppointmentToMatter(string apiURL, string email, string calendarName, string iCalUId, string matterId, string matterNumber, string appointmentGuid, string appointmentTimeZone, string subject, DateTime startDate, DateTime endDate, string criticaldateId, bool isBillable, string onlineMeetingUrl, string accessToken)
        {
            var baseURLAppointments = "appointments/matterpresave";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            var body = new
            {
                IcalUid = iCalUId,
                MatterId = matterId,
                MatterNo = matterNumber,
                Id = appointmentGuid,
                OrganizerEmail = email,
                CalendarName = calendarName,
                AppointmentTimeZone = appointmentTimeZone,
                Subject = subject,
                Start = startDate.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                End = endDate.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                CriticalDateId = criticaldateId,
                IsBillable = isBillable,
                OnlineMeetingUrl = onlineMeetingUrl
            };
            request.AddJsonBody(body);
            var response = client.ExecutePost(request);
            if (!response.IsSuccessful)
            {
                _logger.Info("PreSaveAppointmentToMatter ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("PreSaveAppointmentToMatter Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }

        public bool PreSaveTaskToMatter(string apiURL, string matterId, string matterNumber, string todoGuid, string clientGuid, string leapDueDateXML, string precedentName, string precedentId,
            bool isRemoved, string assignedTaskFlag, string taskTimeZone, bool isBillable,
            string subject, DateTime? startDate, string ownerEmail, int delegationState, string accessToken)
        {
            var baseURLAppointments = "todos/matterpresave";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            var body = new
            {
                Subject = subject,
                MatterId = matterId,
                MatterNo = matterNumber,
                FirmId = "1",
                IsRemoved = isRemoved,
                TodoGuid = todoGuid,
                LeapDueDateXML = leapDueDateXML,
                PrecedentId = precedentId,
                PrecedentName = precedentName,
                ClientId = clientGuid,
                AssignedTaskFlag = assignedTaskFlag,
                TaskTimezone = taskTimeZone,
                IsBillable = isBillable,
                OwnerEmail = ownerEmail,
                Start = (!startDate.HasValue || startDate.Value.Year == 4500) ? null : startDate,
                DelegationState = delegationState
            };
            request.AddJsonBody(body);
            var response = client.ExecutePost(request);
            if (!response.IsSuccessful)
            {
                _logger.Info("PreSaveTaskToMatter ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("PreSaveTaskToMatter Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }

        /// <summary>
        /// Both email and clientGuid travel only in the path, inserted unescaped, and the POST has
        /// no body.
        /// </summary>
        public bool DelegateTodo(string apiURL, string clientGuid, string email, string accessToken)
        {
            var baseURLAppointments = $"todos/delegate/email/{email}/clientid/{clientGuid}";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);


            var response = client.ExecutePost(request);
            if (!response.IsSuccessful)
            {
                _logger.Info("DelegateTodo ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("DelegateTodo Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }

        /// <summary>
        /// Posts updated matter and precedent properties for the task whose clientGuid appears both
        /// in the path and as ClientId in the body. When isDelegated is omitted, IsDelegated is
        /// sent as null.
        /// </summary>
        public bool UpdateTaskProperties(string apiURL, string matterId, string matterNumber, string clientGuid, string leapDueDateXML, string precedentName, string precedentId, bool isBillable, string accessToken, bool? isDelegated = null)
        {
            var baseURLAppointments = $"todos/properties/clientId/{clientGuid}";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLAppointments);

            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);


            var body = new { MatterId = matterId, MatterNo = matterNumber, LeapDueDateXML = leapDueDateXML, PrecedentId = precedentId, PrecedentName = precedentName, ClientId = clientGuid, IsBillable = isBillable, IsDelegated = isDelegated };
            request.AddJsonBody(body);
            var response = client.ExecutePost(request);
            if (!response.IsSuccessful)
            {
                _logger.Info("UpdateTaskProperties ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("UpdateTaskProperties Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return true;
        }

        /// <summary>
        /// Issues a GET to user/linkstatus with the email in the path and deserializes the reply.
        /// Null content yields null instead of a response object.
        /// </summary>
        public SuperdiaryLinkStatusResponse GetSuperdiaryLinkStatus(string apiURL, string email, string accessToken)
        {
            var baseURLUser = $"user/linkstatus/{email}";
            var client = new RestClient(apiURL);
            var request = new RestRequest(baseURLUser);
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService, accessToken);

            var response = client.ExecuteGet(request);
            if (!response.IsSuccessful)
            {
                _logger.Info("GetSuperdiaryLinkStatus ERROR:" + response.StatusCode.ToString() + " " + response.ErrorException?.Message);
                throw response.ErrorException;
            }

            _logger.Debug("GetSuperdiaryLinkStatus Finished: " + response.StatusCode.ToString() + " " + response.Content);
            return JsonConvert.DeserializeObject<SuperdiaryLinkStatusResponse>(response.Content);
        }


    }
}
