/*
 * Loads report state dictionaries from the current service info and gives each HtmlReportControl
 * the state stored under its StateKey. IdPassesRegex, InitializeReport and DisposeReport each call
 * Initialize first and stop when it returns false. Controls that arrive before the states exist
 * wait in PendingInitialization. The first Initialize call that finds states drains that queue
 * under ReportStatesLock and copies any per-key ID patterns into IdentifierRegexPatterns for
 * IdPassesRegex.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Text.RegularExpressions;
using System.Windows.Threading;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Lib
{
	public static class HtmlReportManager
	{
		public static bool IsInitialized { get; private set; }

		/// <summary>
		/// Idempotent once it has stored the report states; returns false only while there is no
		/// current service info. If the service info has no report states yet, it returns true
		/// without marking itself initialized, and ReportStates stays null until a later call finds them.
		/// </summary>
		public static bool Initialize()
		{
			if (IsInitialized)
			{
				return true;
			}

			var serviceInfo = ServiceManager.CurrentServiceInfo;

			if (serviceInfo == null)
			{
				return false;
			}

			var reportStates = serviceInfo.HtmlReportStates;
			if (reportStates != null)
			{
				lock (ReportStatesLock)
				{
					ReportStates = reportStates;

					foreach (var stateKey in reportStates.Keys)
					{
						object value;

						if (reportStates[stateKey].TryGetValue("SIDEBAR_ID_REGEX", out value))
						{
							// A strict pattern is filed under the state key plus "Strict", so for
							// key "Chart" the two patterns sit under "Chart" and "ChartStrict",
							// and callers pick one by the key they pass.
							IdentifierRegexPatterns[stateKey] = value.ToString();
						}

						if (reportStates[stateKey].TryGetValue("SIDEBAR_STRICT_ID_REGEX", out value))
						{
							IdentifierRegexPatterns[stateKey + "Strict"] = value.ToString();
						}
					}

					foreach (var report in PendingInitialization)
					{
						InitializeReportImpl(report);
					}

					PendingInitialization.Clear();
				}

				IsInitialized = true;
			}

			return true;
		}

		public static bool IdPassesRegex(string id, string stateKey)
		{
			var requireRegexSuccess = Initialize();
			if (!requireRegexSuccess)
			{
				return false;
			}

			string pattern;
			// Returns false when no pattern is stored for the key; Regex.IsMatch succeeds on a
			// match anywhere in id unless the pattern itself is anchored.
			return IdentifierRegexPatterns.TryGetValue(stateKey, out pattern) && Regex.IsMatch(id, pattern);
		}

		internal static void InitializeReport(HtmlReportControl report)
		{
			var requireRegexSuccess = Initialize();
			if (!requireRegexSuccess)
			{
				return;
			}

			lock (ReportStatesLock)
			{
				if (ReportStates == null)
				{
					// The Contains check keeps duplicates out of the queue, so each queued control
					// is initialized once when the states arrive.
					if (!PendingInitialization.Contains(report))
					{
						PendingInitialization.Add(report);
					}
				}
				else
				{
					InitializeReportImpl(report);
				}
			}
		}

		internal static void DisposeReport(HtmlReportControl report)
		{
			var requireRegexSuccess = Initialize();
			if (!requireRegexSuccess)
			{
				return;
			}

			lock (ReportStatesLock)
			{
				// Only the pending queue changes, so a control removed here is not initialized
				// when the states later arrive.
				PendingInitialization.Remove(report);
			}
		}

		private static void InitializeReportImpl(HtmlReportControl report)
		{
			// Both callers reach this under ReportStatesLock only after ReportStates is set, so
			// the exception fires only if that call order is broken.
			if (ReportStates == null)
			{
				throw new ApplicationException("ReportStates not initialized");
			}

			if (!ReportStates.ContainsKey(report.StateKey))
			{
				TPLogger.Info(string.Format("No HTML report state for <{0}>", report.StateKey));
				return;
			}

			var state = new BrowserApplicationState(ReportStates[report.StateKey]);

			// On an STA thread the control is initialized synchronously. From any other thread the
			// call is queued on the control's Dispatcher at Normal priority, so this method may
			// return before Initialize has run.
			if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
			{
				report.Initialize(state);
			}
			else
			{
				Action<BrowserApplicationState> initializeAction = report.Initialize;

				report.Dispatcher.BeginInvoke(initializeAction, DispatcherPriority.Normal, state);
			}
		}

		private static Dictionary<string, Dictionary<string, object>> ReportStates { get; set; }

		private static readonly object ReportStatesLock = new object();
		private static readonly List<HtmlReportControl> PendingInitialization = new List<HtmlReportControl>();
		private static readonly Dictionary<string, string> IdentifierRegexPatterns = new Dictionary<string, string>();
	}
}
