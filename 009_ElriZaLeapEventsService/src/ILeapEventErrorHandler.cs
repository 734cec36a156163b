/*
 * Receives exceptions caught while handling a changed events node.
 */
using System;

namespace ElriZa.LeapEventsService
{
    public interface ILeapEventErrorHandler
    {
        void HandleError(Exception ex);
    }
}
