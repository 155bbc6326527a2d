/*
 * One console log entry, built from a severity, message, source and line number. The severity is
 * stored only as the display string taken from MapLogSeverityToString. A second static table pairs
 * each severity with an AtlasLogging level.
 */
using BelreVo.Interop.AtlasLogging;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public class ErrorData
    {
        public enum LogSeverity
        {
            LOGSEVERITY_DEFAULT = 0,
            LOGSEVERITY_VERBOSE = 1,
            /// <summary>
            /// VERBOSE and DEBUG share the value 1, so they are the same enum value and each table
            /// has one entry covering both. Listing DEBUG as a separate key would throw a
            /// duplicate-key exception when the type initializes.
            /// </summary>
            LOGSEVERITY_DEBUG = 1,
            LOGSEVERITY_INFO = 2,
            LOGSEVERITY_WARNING = 3,
            LOGSEVERITY_ERROR = 4,
        };
        /// <summary>
        /// DEFAULT and VERBOSE/DEBUG both map to the debug logging level, so the logger cannot tell
        /// these two apart.
        /// </summary>
        public static readonly Dictionary<LogSeverity, AtlasLoggingLevel> MapLogSeverityToAtlasLoglevel =
            new Dictionary<LogSeverity, AtlasLoggingLevel>
            {
                { LogSeverity.LOGSEVERITY_DEFAULT     , (AtlasLoggingLevel)AtlasLogging.AtlasLoggingConstants.ATLAS_LOGGING_LEVEL_DEBUG},
                { LogSeverity.LOGSEVERITY_VERBOSE     , (AtlasLoggingLevel)AtlasLogging.AtlasLoggingConstants.ATLAS_LOGGING_LEVEL_DEBUG},
                { LogSeverity.LOGSEVERITY_INFO        , (AtlasLoggingLevel)AtlasLogging.AtlasLoggingConstants.ATLAS_LOGGING_LEVEL_INFO},
                { LogSeverity.LOGSEVERITY_WARNING     , (AtlasLoggingLevel)AtlasLogging.AtlasLoggingConstants.ATLAS_LOGGING_LEVEL_WARN},
                { LogSeverity.LOGSEVERITY_ERROR       , (AtlasLoggingLevel)AtlasLogging.AtlasLoggingConstants.ATLAS_LOGGING_LEVEL_ERROR}
            };
        public static readonly Dictionary<LogSeverity, string> MapLogSeverityToString =
            new Dictionary<LogSeverity, string>
            {
                { LogSeverity.LOGSEVERITY_DEFAULT     , "Debug"},
                { LogSeverity.LOGSEVERITY_VERBOSE     , "Debug"},
                { LogSeverity.LOGSEVERITY_INFO        , "Info"},
                { LogSeverity.LOGSEVERITY_WARNING     , "Warning"},
                { LogSeverity.LOGSEVERITY_ERROR       , "Error"}
            };
        /// <summary>
        /// Holds the display text, such as "Warning", rather than the enum value.
        /// </summary>
        public string Level { get; private set; }
        public string Message { get; private set; }
        public string Source { get; private set; }
        public int Line { get; private set; }


        public ErrorData(LogSeverity level, string message, string source, int line)
        {
            // The indexer throws KeyNotFoundException for any value not listed, for example
            // (LogSeverity)5.
            this.Level = MapLogSeverityToString[level];
            this.Message = message;
            this.Source = source;
            this.Line = line;
        }
    }
}
