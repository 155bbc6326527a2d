using System.Collections.Generic;
using System.Diagnostics;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Times an action from the sidebar's start (StartStartupTiming) to the moment its pane is
    /// ready (End), and logs it as a timing event under the message the pane gives (ChangeMessage),
    /// with the parameters added on the way. An action that did not start the sidebar is not timed.
    /// </summary>
    public static class TimedEvents
    {
        private class TimedEvent
        {
            public readonly Stopwatch Watch = Stopwatch.StartNew();
            public string Name;
            public string Message;
            public readonly Dictionary<string, string> Parameters = new Dictionary<string, string>();
        }

        private static readonly Dictionary<string, TimedEvent> Running = new Dictionary<string, TimedEvent>();

        public static void StartStartupTiming(string actionId, string eventName)
        {
            lock (Running)
                Running[actionId] = new TimedEvent { Name = eventName };
        }

        /// <summary>
        /// The sidebar was already started: the startup timing that still runs is dropped.
        /// </summary>
        public static void SkipRunningStartupEvent()
        {
            lock (Running)
                Running.Clear();
        }

        public static void ChangeMessage(string actionId, string message)
        {
            lock (Running)
                if (Running.TryGetValue(actionId, out var timedEvent))
                    timedEvent.Message = message;
        }

        public static void AddParameter(string actionId, string name, string value)
        {
            lock (Running)
                if (Running.TryGetValue(actionId, out var timedEvent))
                    timedEvent.Parameters[name] = value;
        }

        /// <summary>
        /// Logs the action's time in seconds, once.
        /// </summary>
        public static void End(string actionId)
        {
            TimedEvent timedEvent;
            lock (Running)
            {
                if (!Running.TryGetValue(actionId, out timedEvent))
                    return;
                Running.Remove(actionId);
            }
            timedEvent.Parameters["StartupEvent"] = timedEvent.Name;
            TPLogger.LogSidebarTimingEvent(timedEvent.Message ?? timedEvent.Name, (float)timedEvent.Watch.Elapsed.TotalSeconds, timedEvent.Parameters);
        }
    }
}
