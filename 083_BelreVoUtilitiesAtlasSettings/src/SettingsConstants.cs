/*
 * Builds the named-pipe endpoint address at type initialization, appending the current Windows
 * session id to the pipe name. As a result, processes in different sessions get different
 * addresses.
 */
using System.Diagnostics;
using BelreVo.Utilities.Atlas.Settings;

namespace BelreVo.Utilities.Atlas.Settings
{
    public static class SettingsConstants
    {
        private const string ServiceName = "atlassettingsservice";

        private static string _sessionId;

        private static string GetSessionId()
        {
            // Get the session id
            try
            {
                // Cached after the first successful read. If reading the session id throws, the
                // value falls back to "1" and an error is logged.
                if (_sessionId == null)
                {
                    _sessionId = Process.GetCurrentProcess().SessionId.ToString();
                }
            }
            catch (System.Exception exc)
            {
                // Getting the Session ID fails only rarely; fall back to session 1 in that case.
                Log.Error("Error requesting Windows Session ID. Defaulting to 1.", exc);
                _sessionId = "1";
            }

            return _sessionId;

        }

        /// <summary>
        /// Static field initializers run in textual order, so this pipe name is computed before the
        /// endpoint below uses it.
        /// </summary>
        private static string AlvatecPipeName = "ALVATEC_Named_Pipe_AtlasSettings_" +  GetSessionId();

        public static string AtlasSettingsServiceEndpoint  = "net.pipe://localhost/" + AlvatecPipeName + "/" + ServiceName;
    }
}
