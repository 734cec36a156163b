/*
 * Contract for the notification icon UI: changing the icon and tracking its type, showing
 * connectivity and service status messages, starting and stopping a sync animation, taking
 * document records and binaries, updating a pending-document count, and clearing.
 */
using BrataNia.Client.Sync.Model;
using System.Drawing;

namespace RenteFen.Client.FrontView.Views
{
    /// <summary>
    /// Values start at 1, so default(IconType) is 0 and matches no named member.
    /// </summary>
    public enum IconType { [System.ComponentModel.Description("Idle")]Idle = 1, [System.ComponentModel.Description("Sync")]Sync, [System.ComponentModel.Description("Warning")]Warning, [System.ComponentModel.Description("Error")]Error }

    interface INotificationIconView
    {
        void ChangeIcon(Icon icon);
        IconType CurrentIconType { get; set; }

        void ShowOfflineMessage();

        void ShowOnlineMessage();

        void ShowServiceStoppedMessage();

        void ShowServerUnreachableMessage();

        void StartSyncAnimation();

        void StopSyncAnimation();

        void UploadDocumentRecord(DocumentRecord documentRecord);

        void UploadDocumentBinary(DocumentBinary documentBinary);

        void UpdateSummary(int pendingDocuments);

        void Clear();
    }
}
