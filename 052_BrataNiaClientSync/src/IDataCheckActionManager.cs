/*
 * Actions that expose an ActionId and a DoCheck on an IContext are registered with the manager,
 * which runs them through PerformActions.
 */
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync
{
    public interface IDataCheckAction
    {
        string ActionId { get; }
        void DoCheck(IContext context);
    }

    public interface IDataCheckActionManager
    {
        void RegisterAction(IDataCheckAction action);

        void PerformActions();
    }
}
