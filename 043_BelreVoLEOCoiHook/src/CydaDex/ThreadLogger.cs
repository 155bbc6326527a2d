/*
 * Writes debug messages prefixed with the managed thread ID, the thread's apartment state and an
 * optional log ID. Logging happens only if thread debugging was enabled in Settings when the
 * logger was created.
 */
using BelreVo.Utilities.Atlas;
using System.Threading;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class ThreadLogger
    {
        private readonly string _prefix;
        private readonly bool _shouldLogToAtlas;

        public ThreadLogger(string logId = null)
        {
            _prefix = logId == null ? null : logId + ": ";
            _shouldLogToAtlas = Settings.EnableThreadDebugging;
        }

        public void Log(string message)
        {
            if (_shouldLogToAtlas)
            {
                Utilities.Atlas.Log.Debug(GetPrefixedMessage(message));
            }
        }

        private string GetPrefixedMessage(string message)
        {
            var threadApartment = Thread.CurrentThread.GetApartmentState().ToString();
            var threadID = Thread.CurrentThread.ManagedThreadId;
            // Example: thread 7 in STA with log ID "Fetch" gives "[7|STA] Fetch: message".
            return $"[{threadID}|{threadApartment}] {_prefix}{message}";
        }
    }
}
