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
            // that queues another during the run makes the foreach throw.
            foreach (System.Action action in _queuedDelayedAction)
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
            // Clearing after the run makes each queued action run at most once per execution.
            _queuedDelayedAction.Clear();
        }
    }
}
