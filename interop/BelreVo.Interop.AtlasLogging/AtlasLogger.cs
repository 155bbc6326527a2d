// The program's log (AtlasLogging), written from its callers: messages go to Atlas.log and usage
// events to AtlasUsage.log, both in the logs folder of FDSFileLocations. Several processes may
// append at once, so each line is written whole under a named mutex.
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Interop.AtlasLogging
{
    /// <summary>
    /// Levels of a log line. Parts of the program name the same level differently; the names of one
    /// level share its value.
    /// </summary>
    public enum AtlasLoggingLevel
    {
        // No logging (the Outlook pane's (019) name): every level above it logs.
        LogNone = 0,
        AtlasLogLevelDebug = 1,
        AtlasLogLevelInfo = 2,
        AtlasLogLevelWarning = 3,
        AtlasLogLevelError = 4,
        AtlasLoggingLevel_Error = AtlasLogLevelError,
        AtlasLoggingLevel_Debug = AtlasLogLevelDebug,
        AtlasLoggingLevel_Info = AtlasLogLevelInfo,
        AtlasLoggingLevel_Warn = AtlasLogLevelWarning,
        DebugLevel = AtlasLogLevelDebug,
        InfoLevel = AtlasLogLevelInfo,
        WarningLevel = AtlasLogLevelWarning,
        ErrorLevel = AtlasLogLevelError,
        Debug = AtlasLogLevelDebug,
        Info = AtlasLogLevelInfo,
        Warn = AtlasLogLevelWarning,
        Error = AtlasLogLevelError,
        ATLOG_DEBUG = AtlasLogLevelDebug,
        ATLOG_INFO = AtlasLogLevelInfo,
        ATLOG_WARNING = AtlasLogLevelWarning,
        ATLOG_ERROR = AtlasLogLevelError,
        ERROR = AtlasLogLevelError,
        atlasDebugLevel = AtlasLogLevelDebug,
        atlasInfoLevel = AtlasLogLevelInfo,
        atlasWarningLevel = AtlasLogLevelWarning,
        atlasErrorLevel = AtlasLogLevelError,
    }

    /// <summary>
    /// The library's constants, as 010's browser names them (AtlasLogging.AtlasLoggingConstants).
    /// </summary>
    public static class AtlasLogging
    {
        public enum AtlasLoggingConstants
        {
            ATLAS_LOGGING_LEVEL_DEBUG = AtlasLoggingLevel.AtlasLogLevelDebug,
            ATLAS_LOGGING_LEVEL_INFO = AtlasLoggingLevel.AtlasLogLevelInfo,
            ATLAS_LOGGING_LEVEL_WARN = AtlasLoggingLevel.AtlasLogLevelWarning,
            ATLAS_LOGGING_LEVEL_ERROR = AtlasLoggingLevel.AtlasLogLevelError,
        }
    }

    [Guid("3E9A6C15-2B7D-4F80-8E41-D5C09B7A2F63")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAtlasLogger
    {
        void LogInfo(AtlasLoggingLevel level, string sourceFile, int lineNumber, string message);

        /// <summary>
        /// usageParameters is a two-column string array of names and values.
        /// </summary>
        void LogUsage(string eventName, ref Array usageParameters);
    }

    /// <summary>
    /// The logger as its callers hold it.
    /// </summary>
    public interface AtlasLogger : IAtlasLogger
    {
    }

    [Guid("8C2F4D7A-1E63-4B95-A0D8-6F3B9E1C7A24")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AtlasLoggerClass : AtlasLogger
    {
        private const string LogFileName = "Atlas.log";
        private const string UsageLogFileName = "AtlasUsage.log";

        public void LogInfo(AtlasLoggingLevel level, string sourceFile, int lineNumber, string message)
        {
            Append(LogFileName, string.Format(CultureInfo.InvariantCulture, "{0} [{1}] {2}({3}): {4}",
                Timestamp(), LevelNames[(int)level], sourceFile, lineNumber, message));
        }

        /// <summary>One name a level, whichever of its names the caller used.</summary>
        private static readonly string[] LevelNames =
            { "", "AtlasLogLevelDebug", "AtlasLogLevelInfo", "AtlasLogLevelWarning", "AtlasLogLevelError" };

        public void LogUsage(string eventName, ref Array usageParameters)
        {
            var line = new StringBuilder(Timestamp()).Append(" ").Append(eventName);
            var parameters = (string[,])usageParameters;
            for (int i = 0; i < parameters.GetLength(0); i++)
            {
                line.Append(" ").Append(parameters[i, 0]).Append("=").Append(parameters[i, 1]);
            }
            Append(UsageLogFileName, line.ToString());
        }

        private static string LogsDirectory
        {
            get { return new FDSFileLocationsClass().getLogsDirectory(); }
        }

        private static string Timestamp()
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) +
                   " " + System.Diagnostics.Process.GetCurrentProcess().Id;
        }

        private static void Append(string fileName, string line)
        {
            var directory = LogsDirectory;
            Directory.CreateDirectory(directory);
            using (var mutex = new Mutex(false, "AtlasLogging_" + fileName))
            {
                bool acquired;
                try
                {
                    acquired = mutex.WaitOne(5000);
                }
                catch (AbandonedMutexException)
                {
                    acquired = true;
                }
                try
                {
                    File.AppendAllText(Path.Combine(directory, fileName), line + Environment.NewLine, Encoding.UTF8);
                }
                finally
                {
                    if (acquired)
                        mutex.ReleaseMutex();
                }
            }
        }
    }
}
