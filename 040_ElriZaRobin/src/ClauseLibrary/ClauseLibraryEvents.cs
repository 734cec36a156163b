/*
 * Declares the Prism pub/sub events that link the breadcrumb bar, the clause preview and the code
 * that drives them, along with their payload types. Size and route changes carry structured
 * arguments, and route announcements and preview requests carry a string (a folder id or a PDF
 * path). The preview show, hide and insert events carry no payload.
 */
using ElriZa.Services.Contracts;
using Prism.Events;

namespace ElriZa.Robin.ClauseLibrary
{
    public class SizeChangedEvent : PubSubEvent<SizeChangeArgs> { }

    public class BreadCrumbsRouteChangedEvent : PubSubEvent<string> { }

    public class ChangeRouteEvent : PubSubEvent<ChangeRouteArgs> { }

    public class UpdateIsClauseFolderEvent : PubSubEvent<bool> { }

    public class RequestClausePreviewEvent : PubSubEvent<string> { } 
    public class HideClausePreviewEvent : PubSubEvent { } 
    public class ShowClausePreviewEvent : PubSubEvent { }
    public class InsertClausePreviewEvent : PubSubEvent { }

    #region Event args

    /// <summary>
    /// Because this is a struct, each publish hands subscribers their own copy of the width and
    /// pixels-per-dip.
    /// </summary>
    public struct SizeChangeArgs
    {
        public double NewWidth { get; set; }
        public double NewPixelPerDip { get; set; }
    }

    public class ChangeRouteArgs
    {
        /// <summary>
        /// Leaf node of breadcrumbs path.
        /// </summary>
        public Folder Folder { get; set; }

        /// <summary>
        /// Directive to have breadcrumbs control store the incoming current Folder in history.
        /// </summary>
        public bool AddCurrentToHistory { get; set; }
    }

    #endregion
}
