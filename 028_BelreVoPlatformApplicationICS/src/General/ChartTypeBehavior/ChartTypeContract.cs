/*
 * Guard helpers that throw an InvalidOperationException with a fixed message when a required
 * condition fails.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    public static class ChartTypeContract
    {
        public static void Requires(Func<bool> requiredBehavior)
        {
            if (requiredBehavior == null)
            {
                throw new ArgumentNullException("requiredBehavior");
            }
            // The check is evaluated once, here, so any side effects in the delegate run before
            // the bool overload decides whether to throw.
            Requires(requiredBehavior());
        }

        public static void Requires(bool condition)
        {
            if (!condition)
            {
                throw GetBehaviorViolationException();
            }
        }

        internal static Exception GetBehaviorViolationException()
        {
            return new InvalidOperationException("Tried to do an operation that was invalid with the current ChartTypeBehavior.");
        }
    }
}
