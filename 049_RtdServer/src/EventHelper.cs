/*
 * Extension methods that invoke an event delegate only when it has subscribers, so callers need
 * not null-check it before raising.
 */
using System;

namespace RtdServer
{
	public static class EventHelper
	{
		public static void Raise(this EventHandler eventToRaise, object sender)
		{
			if (eventToRaise == null)
				return;
			eventToRaise(sender, EventArgs.Empty);
		}

		public static void Raise<T>(this EventHandler<T> eventToRaise, object sender, T args) where T : EventArgs
		{
			if (eventToRaise == null)
				return;
			eventToRaise(sender, args);
		}
	}
}
