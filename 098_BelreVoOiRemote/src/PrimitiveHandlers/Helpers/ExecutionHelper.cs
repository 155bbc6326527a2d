/*
 * Runs a list of actions in order, skipping a null array or null entries and swallowing any
 * exception, so one failing action doesn't stop the rest. No failure is reported to the caller.
 */
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    internal static class ExecutionHelper
    {
        public static void ExecuteAndResumeNext(params Action[]? actions)
        {
            if (actions == null)
            {
                return;
            }

            foreach (var action in actions)
            {
                try
                {
                    action?.Invoke();
                }
                catch
                {
                }
            }
        }
    }
}
