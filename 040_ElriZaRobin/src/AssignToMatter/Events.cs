/*
 * Payload types for the events the assign-to-matter views exchange through Prism's event
 * aggregator. The generic argument of each class is what subscribers receive, and the classes
 * without one carry no payload.
 */
namespace ElriZa.Robin.AssignToMatter
{
    using ElriZa.Services.Contracts.Model;
    using Prism.Events;

    public class MatterFilterChangedEvent : PubSubEvent<string> { }

    public class MatterSearchChangedEvent : PubSubEvent<string> { }

    public class MatterIncludeArchivedChangedEvent : PubSubEvent<bool> { }

    public class MatterSelectionChangedEvent : PubSubEvent<MatterInfo> { }

    public class FolderSelectionChangedEvent : PubSubEvent<MatterFolderInfo> { }

    public class BeforeCloseWindowEvent : PubSubEvent { }

    public class CloseWindowEvent : PubSubEvent<bool> { }

    public class DocumentNameChangedEvent : PubSubEvent<string> { }

    /// <summary>
    /// The window view model publishes this once a document name change has been stored in its
    /// output.
    /// </summary>
    public class DocumentNameChangeCompletedEvent : PubSubEvent { }

    public class AttachmentOptionChangedEvent : PubSubEvent<AttachmentOptions.EmailAttachment> { }

    public class MatterListSortChangedEvent : PubSubEvent<MatterSortInfo> { }

    /// <summary>
    /// SearchMatterViewModel treats the string as a chosen filter, setting it and publishing
    /// MatterFilterChangedEvent.
    /// </summary>
    public class ToggleMatterFilter : PubSubEvent<string> { }

    public class AttachmentOptionsToggleChangeEvent : PubSubEvent<bool> { }

    public class AttachmentsAvailibilityChangeEvent : PubSubEvent<bool> { }

    public class BillableChangedEvent : PubSubEvent<bool> { }

    public class IsShortNameChangedEvent : PubSubEvent<bool> { }

}
