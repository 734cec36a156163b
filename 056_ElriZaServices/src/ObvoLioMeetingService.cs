/*
 * Defines the JSON payloads for creating and updating online meetings and the results read back,
 * and sends them through WebRequestService with a caller-supplied access token and endpoint URL.
 * Create posts the request, update puts it, and delete sends a DELETE to the endpoint with the
 * meeting id appended as a path segment. Each call builds its own WebRequestService, so calls
 * share no connection state; the only instance state is the logger. Create lets any exception
 * reach the caller, while update and delete log it and return null.
 */
using ElriZa.Services.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ElriZa.Services
{

    #region Common
    /// <summary>
    /// Start and end are plain strings and no date format is checked here, so any format rule is
    /// left to the caller and the receiving endpoint.
    /// </summary>
    public class Schedule
    {
        [JsonProperty("startDate")]
        public string StartDate { get; set; }
        [JsonProperty("endDate")]
        public string EndDate { get; set; }
    }

    public class Attendee
    {
        [JsonProperty("firstName")]
        public string FirstName { get; set; }
        [JsonProperty("lastName")]
        public string LastName { get; set; }
        [JsonProperty("email")]
        public string Email { get; set; }
    }
    #endregion

    #region Request

    /// <summary>
    /// The JsonProperty names set the camelCase keys that Newtonsoft.Json writes, so renaming a C#
    /// property leaves the wire name unchanged, but editing an attribute changes it.
    /// </summary>
    public class CreateOnlineMeetingRequest
    {
        [JsonProperty("organiserEmail")]
        public string OrganiserEmail { get; set; }
        [JsonProperty("matterId")]
        public string MatterId { get; set; }
        [JsonProperty("title")]
        public string Title { get; set; }
        [JsonProperty("details")]
        public string Details { get; set; }
        [JsonProperty("locations")]
        public List<string> Locations { get; set; }
        [JsonProperty("attendees")]
        public List<Attendee> Attendees { get; set; }
        [JsonProperty("schedule")]
        public Schedule Schedule { get; set; }
    }

    /// <summary>
    /// Carries the same fields as the create request plus ExternalId.
    /// </summary>
    public class UpdateOnlineMeetingRequest
    {
        [JsonProperty("externalId")]
        public string ExternalId { get; set; }
        [JsonProperty("organiserEmail")]
        public string OrganiserEmail { get; set; }
        [JsonProperty("matterId")]
        public string MatterId { get; set; }
        [JsonProperty("title")]
        public string Title { get; set; }
        [JsonProperty("details")]
        public string Details { get; set; }
        [JsonProperty("schedule")]
        public Schedule Schedule { get; set; }
        [JsonProperty("locations")]
        public List<string> Locations { get; set; }
        [JsonProperty("attendees")]
        public List<Attendee> Attendees { get; set; }
    }

    #endregion

    #region Response

    /// <summary>
    /// Has no JsonProperty attributes, so under Newtonsoft.Json defaults incoming keys are matched
    /// to these property names case-insensitively.
    /// </summary>
    public class CreateOnlineMeetingResponse
    {
        public string Id { get; set; }
        public string MeetingUrl { get; set; }
        public string Provider { get; set; }
        public string ProviderMeetingId { get; set; }
    }

    public class UpdateOnlineMeetingResponse
    {
        public string Id { get; set; }
        public string MeetingUrl { get; set; }
    }

    #endregion

    #region WebRequestService

    public class ObvoLioIntegratorApiMeetingService
    {
        private readonly ILogger _logger;

        public ObvoLioIntegratorApiMeetingService()
        {
            _logger = LoggerFactory.Create<ObvoLioIntegratorApiMeetingService>();
        }
        /// <summary>
        /// Has no try/catch, so any exception from WebRequestService.Post reaches the caller,
        /// unlike the update and delete calls.
        /// </summary>
        public CreateOnlineMeetingResponse CreateOnlineMeeting(string accessToken, string lcIntegratorUrl, CreateOnlineMeetingRequest createOnlineMeetingRequest)
        {
            var service = new WebRequestService();
            var response = service.Post<CreateOnlineMeetingResponse, CreateOnlineMeetingRequest>(createOnlineMeetingRequest, lcIntegratorUrl, accessToken);
            return response;
        }

        /// <summary>
        /// Errors are logged and turned into a null return, so callers must treat null as failure
        /// rather than as an empty result.
        /// </summary>
        public UpdateOnlineMeetingResponse UpdateOnlineMeeting(string accessToken, string lcIntegratorUrl, UpdateOnlineMeetingRequest updateOnlineMeetingRequest)
        {
            try
            {
                var service = new WebRequestService();
                var response = service.Put<UpdateOnlineMeetingResponse, UpdateOnlineMeetingRequest>(updateOnlineMeetingRequest, lcIntegratorUrl, accessToken);
                return response;
            }
            catch (Exception e)
            {
                _logger.Error(e);
                return null;
            }
        }
        /// <summary>
        /// Reuses CreateOnlineMeetingResponse as the result type of the DELETE; as with update, any
        /// exception is logged and yields null.
        /// </summary>
        public CreateOnlineMeetingResponse DeleteOnlineMeeting(string accessToken, string lcIntegratorUrl, string meetingId)
        {
            try
            {
                var service = new WebRequestService();
                // The id is joined with a single '/', so base "meetings" and id "42" give
                // "meetings/42"; the id is not URL-encoded.
                var url = lcIntegratorUrl + "/" + meetingId;
                var response = service.Delete<CreateOnlineMeetingResponse>(url, accessToken);
                return response;
            }
            catch (Exception e)
            {
                _logger.Error(e);
                return null;
            }
        }
    }

    #endregion
}
