/*
 * Signals across processes that an add-in has finished loading. The loaded side writes a
 * FinishedLoadingNotification to a file, and a checker later reads that same file back. Both sides
 * must pass the same app name and session id so that GetNotificationFileName builds the same path.
 */
using System.IO;
using ElriZa.Services.Communication;

namespace ElriZa.Services
{
    public static class AddinStatusService
    {
        public static void SendFinishedLoadingNotification(string sessionId, string appName)
        {
            var filename = GetNotificationFileName(sessionId, appName);
            InternalCommunicator.WriteResponseWithFileName(new FinishedLoadingNotification(), filename);
        }

        public static bool IsFinishedLoading(string sessionId, string appName)
        {
            var filename = GetNotificationFileName(sessionId, appName);
            var response = InternalCommunicator.ReadResponse<FinishedLoadingNotification>(filename);
            // Readiness depends only on a non-null read; the Status value is not inspected.
            return response != null;
        }

        private static string GetNotificationFileName(string sessionId, string appName)
        {
            var filenameSuffix = GetFilenameSuffix(sessionId, appName);
            var path = InternalCommunicator.GetResponseFilePath(null);
            // For example, appName "Word" and sessionId "3" give
            // FinishedLoadingNotification_Word_3 in the response directory.
            return Path.Combine(path, $"FinishedLoadingNotification_{filenameSuffix}");
        }

        private static string GetFilenameSuffix(string sessionId, string appName)
        {
            return $"{appName}_{sessionId}";
        }
    }

    public class AddinNotificationRequest
    {
        public string SessionId { get; set; }
        public bool NotifyWhenFinishedLoading { get; set; }
        public string NotificationFilename { get; set; }
    }

    public class FinishedLoadingNotification
    {
        public string Status { get; set; } = "READY";
    }
}
