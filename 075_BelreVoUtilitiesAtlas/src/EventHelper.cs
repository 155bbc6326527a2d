/*
 * Extension methods raise an event only when it has subscribers, since a null handler is skipped;
 * the plain overload passes EventArgs.Empty.
 */
using System;

namespace BelreVo.Utilities.Atlas
{
    public static class EventHelper
    {
        public static void Raise(this EventHandler eventToRaise, object sender)
        {
            eventToRaise?.Invoke(sender, EventArgs.Empty);
        }

        public static void Raise<T>(this EventHandler<T> eventToRaise, object sender, T args) where T : EventArgs
        {
            eventToRaise?.Invoke(sender, args);
        }
    }
}
