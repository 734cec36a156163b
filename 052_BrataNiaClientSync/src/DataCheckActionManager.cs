/*
 * Keeps an ordered list of check actions, at most one per ActionId, and runs each one in
 * registration order against the current context.
 */
using BrataNia.Client.Sync.Configuration;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync
{
	public class DataCheckActionManager : IDataCheckActionManager
	{
		private readonly IList<IDataCheckAction> _actions;

		public DataCheckActionManager()
		{
			_actions = new List<IDataCheckAction>();
		}

		public void RegisterAction(IDataCheckAction action)
		{
			// A later action with an ActionId already present is ignored, so the first
			// registration wins.
			if (_actions.Any(a => a.ActionId == action.ActionId))
				return;

			_actions.Add(action);
		}

		public void PerformActions()
		{
			foreach (var action in _actions)
			{
				action.DoCheck(ContextManager.CurrentContext);
			}
		}
	}
}
