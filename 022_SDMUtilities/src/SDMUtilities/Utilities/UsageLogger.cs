/*
 * Records usage telemetry through overloads that all end in Log(string, properties). That method
 * logs an SdmUsageEntry carrying the properties, then a CoiEventUsageEntry carrying only the event
 * name. Enum events and keys are sent as their ToString names.
 */
using BelreVo.Utilities.Atlas;
using EvtaTra.Utilities.ExtensionMethods;
using SDMUtilities.Models;
using System.Collections.Generic;
using System.Globalization;

namespace SDMUtilities.Utilities
{
	public static class UsageLogger
	{
		public static void Log(SdmUsageEvent eventName, SdmUsagePropertyKey propertyName, object propertyValue)
		{
			Log(eventName.ToString(), new List<KeyValuePair<string, string>>
			{
				new KeyValuePair<string, string>(propertyName.ToString(), propertyValue.ToStringUsingInvariantCulture())
			});
		}

		public static void Log(string eventName, SdmUsageSource source)
		{
			// DoNotLog suppresses the event entirely; any other source is sent as a Source
			// property.
			if (source == SdmUsageSource.DoNotLog)
			{
				return;
			}

			Log(eventName, new List<KeyValuePair<string, string>>
			{
				new KeyValuePair<string, string>("Source", source.ToString())
			});
		}

		public static void Log(SdmUsageEvent usageEvent)
		{
			// Plain events are tagged with the General source.
			Log(usageEvent.ToString(), SdmUsageSource.General);
		}

		public static void Log(SdmUsageEvent usageEvent, string callingAppId)
		{
			Log(usageEvent, SdmUsagePropertyKey.CallingAppId, callingAppId);
		}

		public static void Log(string eventName, IEnumerable<KeyValuePair<string, string>> properties)
		{
			// A null or empty name logs nothing; properties must be non-null because they are
			// enumerated.
			if (string.IsNullOrEmpty(eventName))
			{
				return;
			}

			var usageEntry = new SdmUsageEntry(eventName);
			foreach (var property in properties)
			{
				usageEntry.AddProperty(property);
			}
			usageEntry.Log();
			// Logged for every named event, without the properties.
			var coiEntry = new CoiEventUsageEntry(eventName);
			coiEntry.Log();
		}

		/// <summary>
		/// Sends a Performance event whose elapsed time is converted to an integer and formatted
		/// with the invariant culture, so the output does not depend on the current culture.
		/// </summary>
		public static void Log(string performanceEntryName, double time)
		{
			var eventName = SdmUsageEvent.Performance.ToString();
			var properties = new List<KeyValuePair<string, string>>
			{
				new KeyValuePair<string, string>(SdmUsagePropertyKey.PerformanceEntryId.ToString(), performanceEntryName),
				new KeyValuePair<string, string>(SdmUsagePropertyKey.PerformanceEntryTimeElapsed.ToString(), time.ToInt().ToString(CultureInfo.InvariantCulture))
			};

			Log(eventName, properties);
		}
	}
}
