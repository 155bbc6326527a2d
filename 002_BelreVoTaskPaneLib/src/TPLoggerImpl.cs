using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.AtlasLogging;
using BelreVo.TaskPane.FuelService;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace BelreVo.TaskPane.Lib
{
	internal class TPLoggerImpl : OfficeErrorsToClpLogger
	{
		// Record every usage entry that is logged.
		static readonly object UsageEntriesLock = new object();
		/// <summary>
		/// Every logged usage event and timing event is appended here and never removed, so the
		/// list grows for the life of the process; all access goes through UsageEntriesLock.
		/// </summary>
		static readonly List<UsageEntry> UsageEntries = new List<UsageEntry>();

		/// <summary>
		/// Returns a snapshot copy taken under the lock, so callers can enumerate it while other
		/// threads keep logging.
		/// </summary>
		internal static List<UsageEntry> GetUsageEntries()
		{
			lock (UsageEntriesLock)
				return new List<UsageEntry>(UsageEntries);
		}

		public override void ParseMessageInfo(Logger.MessageInfo info, MethodBase methodBase, Exception exception)
		{
			// Base implementations
			base.ParseMessageInfo(info, methodBase, exception);

			// Renames the reported assembly prefix, e.g. "BelreVo.TaskPane.Foo" becomes
			// "Sidebar.Foo"; the match ignores case but the rest of the name is kept as it was.
			if (info.AssemblyName.StartsWith("BelreVo.TaskPane", StringComparison.InvariantCultureIgnoreCase))
				info.AssemblyName = "Sidebar" + info.AssemblyName.Substring("BelreVo.TaskPane".Length);
		}

		/// <summary>
		/// Only Error-level messages can be copied to the usage log; each setting below can veto
		/// the copy, and the server flag decides before the in-house check is reached.
		/// </summary>
		public override bool ShouldCopyMessageToUsageLog(AtlasLoggingLevel severity)
		{
			if (severity != AtlasLoggingLevel.Error)
				return false;

			if (Logger.ExcludeErrorsFromUsageLog)
				return false;

			if (ReadOnlySettings.DisableErrorsToUsageLog)
				return false;

			switch (ServiceManager.ServerFlags.ErrorUploadBehavior)
			{
				case ServiceManager.ServerFlags.ErrorUpload.SendErrors:
					return true;

				case ServiceManager.ServerFlags.ErrorUpload.DoNotSendErrors:
					return false;

				default:
					// With no explicit server choice, messages are copied only when settings allow
					// it or the user is in-house.
					return ReadOnlySettings.AllowNonInhouseErrorsToUsageLog || _isInhouseUser;
			}
		}

		protected override bool LogInnerExceptions { get { return true; } }
		protected override bool LogRepeatedErrors { get { return false; } }
		protected override string ExceptionDelimiter { get { return "\n"; } }
		protected override string SourceFilename { get { return "Sidebar"; } }
		protected override string ErrorEventName { get { return "DMError"; } }
		protected override string FailsafeLog { get { return "SidebarFailsafeLog.log"; } }
		protected override string TimingEventName { get { return "SBTiming"; } }

		/// <summary>
		/// Read once when the type initializes, so a change in validity status is not seen until
		/// restart.
		/// </summary>
		static bool _isInhouseUser = AtlasProductValidity.IsInhouseUser;

		//Log Sidebar event
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal void LogSidebarEvent(UsageEvent usageEvent)
		{
			try
			{
				//get event properties
				var properties = new Dictionary<string, string>();
				properties["Event"] = usageEvent.Event;
				// Set before the user properties are merged, so a user property named "Event" or
				// "ActionID" makes Add throw and the event is silently dropped.
				properties["ActionID"] = "Sidebar." + usageEvent.Event;

				// only add the user defined ones now
				if (usageEvent.Properties != null)
				{
					foreach (var keyValuePair in usageEvent.Properties)
					{
						properties.Add(keyValuePair.Key, keyValuePair.Value);
					}
				}

				LogUsageWithApplicationInformation("SBEvent", usageEvent.App, usageEvent.AppVersion, properties);

				WriteToVisualStudio("Usage event:" + usageEvent.Event);
				// Reached only if the upload call did not throw, so the in-memory list never holds
				// an event that failed to log.
				AddUsageEntry(usageEvent.Event, properties);
			}
			catch (Exception) { }
		}

		//Log Sidebar timing event
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal void LogSidebarTimingEvent(TimedUsageEvent usageEvent)
		{
			try
			{
				//log timing event
				LogTiming(usageEvent.Event, usageEvent.Timing, usageEvent.App, usageEvent.AppVersion, usageEvent.Properties, null);

				// Add a usage entry with the same properties as logged above.
				var props = GenerateLogTimingParameters(usageEvent.Event, usageEvent.Timing, usageEvent.App, usageEvent.AppVersion, usageEvent.Properties);
				// Built from the same parameters as the timing log, so the in-memory entry matches
				// what was sent.
				AddUsageEntry(usageEvent.Event, props, usageEvent.Timing);
			}
			catch (Exception) { }
		}

		void AddUsageEntry(string name, Dictionary<string, string> eventProps, float? timing = null)
		{
			try
			{
				// Flattens the properties to "key:value" lines, e.g. {A:1, B:2} becomes
				// "A:1\nB:2".
				var stringified = "";
				foreach (var property in eventProps)
				{
					if (!string.IsNullOrEmpty(stringified))
						stringified += "\n";
					stringified += property.Key + ":" + property.Value;
				}
				lock (UsageEntriesLock)
					UsageEntries.Add(new UsageEntry(name, stringified, timing));
			}
			catch (Exception e1)
			{
				FailSafeLogger("***** Logging add usage error : " + e1.Message);
			}
		}
	}
}
