/*
 * Outcomes of a request action. Unknown is the zero value, and Success stands apart from the many
 * failure kinds, such as network errors, timeouts, access problems and licensing.
 */
namespace BrataNia.Client.Sync.Requests
{
    public enum RequestActionResult
    {
        Unknown,
        Success,
        Failure,
        CommunicationError,
        InternalError,
        NetworkError,
        TimedOut,
        BadRequest,
        FileNotFound,
        Offline,
        AccountLocked,
        InitialState,
        LicenseExpired,
        NoHandler,
        Rejected,
        InstanceRetired,
        AccessDenied,
        ReauthRequired
    }
}
