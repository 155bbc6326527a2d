using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook
{
    public class DelayedAction
    {
        private List<Action> _queuedDelayedAction;

        public DelayedAction()
        {
            _queuedDelayedAction = new List<Action>();
        }
        
        public void QueueAction(Action action)
        {
            _queuedDelayedAction.Add(action);
        }

        public void ExecuteActions()
        {
            // Each action runs in its own try, so one failure does not stop the rest; an action
            // that queues another during the run adds it to the next execution.
            // Clearing before the run makes each queued action run at most once per execution.
            List<Action> actions = new List<Action>(_queuedDelayedAction);
            _queuedDelayedAction.Clear();
            foreach (System.Action action in actions)
            {
                try
                {
                    action();
                }
                catch (Exception exception)
                {
                    Log.Error("Unable to execute the delayed action", exception);
                }
            }
        }
    }
}
