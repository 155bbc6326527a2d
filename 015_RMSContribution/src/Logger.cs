/*
 * Static logger that appends level, time and text, plus any exception message and stack trace, to
 * a log file under Settings.LogsDir. When LogToUrl is set, each entry is also sent as a
 * fire-and-forget GET request. Entries below LogLevel are dropped. Errors during logging are
 * swallowed.
 */
using System;
using System.IO;
using System.Net;

namespace RMSContribution
{
    public abstract class Logger
    {
        private static String logFile = Settings.LogsDir + "\\RMSContributionEditor.log";
        /// <summary>
        /// Levels in increasing severity; the array order decides the filtering in DoLog.
        /// </summary>
        public readonly static String[] LogLevels = new String[] { "NONE", "DEBUG", "INFO", "ERROR" };

        public static String LogLevel { get; set; }

        public static String LogToUrl { get; set; }

        private static bool DoLog(String level)
        {
            if (LogLevel == null || LogLevel == "NONE")
            {
                return false;
            }
            // With LogLevel "INFO", DEBUG (1) is below INFO (2) and is dropped, while ERROR (3) is
            // kept. An unrecognised LogLevel gives -1 and lets every known level through.
            return Array.IndexOf(LogLevels, level) >= Array.IndexOf(LogLevels, LogLevel);
        }

        public static void Log(String level, String text, Exception e)
        {
            try
            {
                if (!DoLog(level))
                {
                    return;
                }

                // The second argument appends, so each entry adds to the same file.
                using (StreamWriter file = new StreamWriter(logFile, true))
                {
                    file.WriteLine("{0} {1} - {2}", level, DateTime.Now, text);
                    if (e != null)
                    {
                        file.WriteLine(e.Message);
                        file.WriteLine(e.StackTrace);
                    }
                }

                if (LogToUrl != null)
                {
                    WebClient webClient = WebClientFactory.GetInstance().Create();
                    String url;
                    // Joins the parameters to any existing query with & or starts a new one with
                    // ?.
                    if (LogToUrl.Contains("?"))
                    {
                        url = LogToUrl + "&";
                    }
                    else
                    {
                        url = LogToUrl + "?";
                    }
                    url += "source=ContributionEditor&level=" + Uri.EscapeDataString(level ?? "") + "&text=" + Uri.EscapeDataString(text ?? "");
                    if (e != null)
                    {
                        url += "&errorMessage=" + Uri.EscapeDataString(e.Message ?? "") + "&stackTrace=" + Uri.EscapeDataString(e.StackTrace.ToString());
                    }

                    // Not awaited; the result and any server error are ignored.
                    webClient.DownloadStringAsync(new Uri(url));
                }
            }
            catch (Exception)
            { }
        }

        public static void Debug(String text)
        {
            Log("DEBUG", text, null);
        }

        public static void Info(String text)
        {
            Log("INFO", text, null);
        }

        public static void Error(String text, Exception e)
        {
            Log("ERROR", text, e);
        }
    }
}
