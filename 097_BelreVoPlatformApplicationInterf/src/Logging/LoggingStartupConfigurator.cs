using System.Diagnostics;
using System.IO;
using log4net.Appender;
using log4net.Config;
using log4net.Core;
using log4net.Layout;
using log4net.Repository.Hierarchy;
using log4net.Util;

namespace BelreVo.Platform.Logging
{
    /// <summary>
    /// Sets up log4net for component applications: the defaults each repository starts from and,
    /// when a folder is given, configuration files in that folder that replace them while the
    /// program runs.
    /// </summary>
    public static class LoggingStartupConfigurator
    {
        /// <summary>
        /// Folder of "&lt;repository name&gt;.config" files; null, the default, leaves watching off. A host
        /// sets it before the first component application is created.
        /// </summary>
        public static string WatchedConfigDir { get; set; }

        /// <summary>
        /// log4net's own messages go to the trace listeners instead of the console.
        /// </summary>
        public static void InitializeInternalLogRerouter()
        {
            LogLog.EmitInternalMessages = false;
            LogLog.LogReceived += (sender, e) => Trace.WriteLine(e.LogLog.Prefix + e.LogLog.Message, "log4net");
        }

        /// <summary>
        /// Empties the repository and configures it anew: Info and above, to the trace listeners.
        /// </summary>
        public static void RestoreRepositoryDefaults(Hierarchy hierarchy)
        {
            hierarchy.ResetConfiguration();

            var layout = new PatternLayout("%date [%thread] %-5level %logger - %message%newline");
            var appender = new TraceAppender { Layout = layout };
            appender.ActivateOptions();

            hierarchy.Root.AddAppender(appender);
            hierarchy.Root.Level = Level.Info;
            hierarchy.Configured = true;
        }

        /// <summary>
        /// Applies the repository's file from the watched folder and keeps watching it for changes;
        /// false when there is no such file or it configures nothing.
        /// </summary>
        public static bool ConfigureWatched(Hierarchy hierarchy)
        {
            var configFile = new FileInfo(Path.Combine(WatchedConfigDir, hierarchy.Name + ".config"));
            if (!configFile.Exists)
            {
                return false;
            }

            XmlConfigurator.ConfigureAndWatch(hierarchy, configFile);
            return hierarchy.Configured;
        }
    }
}
