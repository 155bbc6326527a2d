/*
 * Collects formula usage events and sends them as aggregated usage records in small paced batches.
 * LogFormulaUsage enqueues an event and pushes a one-shot timer back, so a burst of calls produces
 * one flush after a quiet gap. The timer callback posts to the main thread to read the active
 * workbook's name and path from Excel. A thread-pool task then drains the queue, counts uses per
 * formula and writes one record per distinct formula. The static constructor reads settings from
 * the registry and leaves the logger inactive if logging is disabled or setup fails.
 */
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace RtdServer
{
	static class UsageLogger
	{
		private enum UsageType
		{
			USAGE_ERROR = 0,
			FDSLIVE_FORMULA_USAGE = 1,
		}

		private static bool _IsInitialized { get; set; } = false;
		private static HashSet<string> _legacyFormulas = null;
		private static ConcurrentQueue<UsageLogInfo> _usageLogBatchList = null;
		private static System.Threading.Timer _batchIdentifierTimer = null;
		public static BelreVo.Interop.CoiDirector.ICoiDirectorInternal CoiDirectorInternal { get; set; }
		private static string _HostWorkbookName = null;
		private static string HostWorkbookName
		{
			get => _HostWorkbookName;
			set
			{
				// Skips re-encryption when the new value equals the stored one, so repeated
				// flushes for the same workbook reuse the encrypted string.
				if ((value ?? string.Empty).Equals(_HostWorkbookName))
					return;

				_HostWorkbookName = value;
				_EncryptedWorkbookName = BelreVo.Utilities.Atlas.Log.EncryptString(value);
			}
		}
		private static string _EncryptedWorkbookName { get; set; }
		private static string _HostWorkbookPath = null;
		private static string HostWorkbookPath
		{
			get => _HostWorkbookPath;
			set
			{
				if ((value ?? string.Empty).Equals(_HostWorkbookPath))
					return;

				_HostWorkbookPath = value;
				_EncryptedWorkbookPath = BelreVo.Utilities.Atlas.Log.EncryptString(value);
			}
		}
		private static string _EncryptedWorkbookPath { get; set; }
		private static object _activeWorkbookDetectionLock = new object();

		private static int _BatchSeparatorInterval { get; set; }
		private static int _BatchSize { get; set;  }
		private static int _BatchSendInterval { get; set; }
		private static bool _DisableUsageLogging { get; set; }

		static UsageLogger()
		{
			try
			{
				_BatchSeparatorInterval = BelreVo.Utilities.Atlas.RegistryHelper.GetRegistryIntSetting(
					"OfficeIntegration", "CliveUsageLoggingBatchSeparatorInterval", 100); //100 ms separation between batches

				_BatchSize = BelreVo.Utilities.Atlas.RegistryHelper.GetRegistryIntSetting(
					"OfficeIntegration", "CliveUsageLoggingBatchSize", 20); //send only 20 rows at a time in a batch 

				_BatchSendInterval = BelreVo.Utilities.Atlas.RegistryHelper.GetRegistryIntSetting(
					"OfficeIntegration", "CliveUsageLoggingBatchSendInterval", 70); //after every x rows, wait some time before sending more data

				_DisableUsageLogging = BelreVo.Utilities.Atlas.RegistryHelper.GetRegistryBoolSetting(
					"OfficeIntegration", "CliveDisableUsageLogging", false); //registry to disable usage logging

				// Returning here still runs the finally block, which clears the timer and queue
				// because _IsInitialized is still false.
				if (_DisableUsageLogging)
				{
					return;
				}

				// Reads one formula name per line and stops at the first blank line or the end of
				// the resource.
				using (StreamReader s = new StreamReader(typeof(UsageLogger).Assembly.GetManifestResourceStream("RtdServer.legacy_formulas.txt")))
				{
					_legacyFormulas = new HashSet<string>();
					while (true)
					{
						string line = s.ReadLine();
						if (String.IsNullOrWhiteSpace(line)) break;
						_legacyFormulas.Add(line);
					}
				}

				// A due time and period of -1 create the timer disabled; LogFormulaUsage arms it.
				_batchIdentifierTimer = new System.Threading.Timer(NextBatchIsReadyCallback, null, -1, -1);

				_usageLogBatchList = new ConcurrentQueue<UsageLogInfo>();

				_IsInitialized = true;
			}
			catch (Exception)
			{
				_IsInitialized = false;
				LogUsageError("An exception occurred in the static constructor for UsageLogger");
			}
			finally 
			{
				if (!_IsInitialized)
				{
					_batchIdentifierTimer = null;
					_usageLogBatchList = null;
				}
			}
		}

		private struct UsageLogInfo
		{
			public UsageType Type { get; set; }
			public string Item { get; set; }
		}

		private static bool IsLegacyFormula(string formula)
		{
			return _legacyFormulas.Contains(formula);
		}

		public static void LogFormulaUsage(string formulaName)
		{
			try
			{
				if (_DisableUsageLogging || !_IsInitialized)
				{
					return;
				}

				if (String.IsNullOrWhiteSpace(formulaName))
				{
					BelreVo.Utilities.Atlas.Log.Warn("usage event logging attempted with missing information! formulaName:" + formulaName);
					return;
				}
				
				_usageLogBatchList.Enqueue(
					new UsageLogInfo
					{
						Type = UsageType.FDSLIVE_FORMULA_USAGE,
						Item = formulaName,
					});
				
				// Each call restarts a single-shot countdown of _BatchSeparatorInterval ms (100 by
				// default), so the flush runs only after calls pause for that long.
				_batchIdentifierTimer.Change(_BatchSeparatorInterval, -1);
			}
			catch(Exception e)
			{
				BelreVo.Utilities.Atlas.Log.Error("LogFdsLiveUsage Exception: ", e);
			}
		}

		private static void LogUsageError(string errorMessage)
		{
			BelreVo.Utilities.Atlas.Log.Usage(UsageType.USAGE_ERROR.ToString(), new Dictionary<string, string>
			{
				{ "__clp_index", "fdslive_usage_log" },
				{ "ErrMsg", errorMessage }
			});
		}

		private static void NextBatchIsReadyCallback(Object state)
		{
			try
			{
				// Excel objects are read on the main thread, so the timer thread only posts the
				// work there.
				BelreVo.Utilities.Atlas.MainThread.Post(ExecuteLoggingOnExcelReady, null);
			}
			catch (Exception e)
			{
				BelreVo.Utilities.Atlas.Log.Error("NextBatchIsReadyCallback exception: ", e);
			}
		}

		private static void ExecuteLoggingOnExcelReady(object state)
		{
			try
			{
				Application application = CoiDirectorInternal?.Context?.Application as Application;
				if (application == null)
				{
					BelreVo.Utilities.Atlas.Log.Error("Excel.Application reference is Invalid (null)");
					return;
				}

				//try and get the active workbook reference..
				var loopUntil = 10000;
				var loopAtIncrementInMs = 100;
				// The counter drops by 100 per check, allowing up to 100 checks of ActiveWorkbook
				// before giving up.
				while (application.ActiveWorkbook == null && loopUntil > 0)
				{
					loopUntil = loopUntil - loopAtIncrementInMs;
					Task.Delay(loopAtIncrementInMs);
				}

				if (loopUntil <= 0)
				{
					BelreVo.Utilities.Atlas.Log.Error("The ActiveWorkbook reference could not be acquired!");
					return;
				}
				
				lock (_activeWorkbookDetectionLock)
				{
					HostWorkbookName = application.ActiveWorkbook?.Name;
					HostWorkbookPath = application.ActiveWorkbook?.Path;
					BelreVo.Utilities.Atlas.Log.Debug("HostWorkbookName:" + HostWorkbookName + " ; HostWorkbookPath:" + HostWorkbookPath);
				}

				// The encrypted values are copied to locals before the work leaves the main
				// thread, so the background task logs the workbook captured for this flush even if
				// a later flush changes the fields.
				var encryptedWorkbookName = _EncryptedWorkbookName;
				var encryptedWorkbookPath = _EncryptedWorkbookPath;

				Action logTask = () => { WriteLogs(encryptedWorkbookName, encryptedWorkbookPath); };
				Task.Run(logTask);
			}
			catch (Exception e)
			{
				BelreVo.Utilities.Atlas.Log.Error("exception: ", e);
			}
		}

		private static object _writeLogsLock = new object();
		private static void WriteLogs(string workbookName, string workbookPath)
		{
			try
			{
				// The lock keeps two flushes from draining and sending at the same time.
				lock (_writeLogsLock)
				{
					var aggregatedLogCollection = new Dictionary<UsageType, Dictionary<string, int>>();
					foreach (UsageType val in Enum.GetValues(typeof(UsageType)))
					{
						aggregatedLogCollection.Add(val, new Dictionary<string, int>());
					}

					UsageLogInfo logInfo;
					// Drains every queued event and counts them per type and formula; three calls
					// for the same formula become one record with usageCount 3.
					while (_usageLogBatchList.TryDequeue(out logInfo))
					{
						var count = aggregatedLogCollection[logInfo.Type];
						if (count.ContainsKey(logInfo.Item))
						{
							count[logInfo.Item]++;
						}
						else
						{
							count.Add(logInfo.Item, 1);
						}
					}

					int logCount = 0;
					foreach (UsageType batchLog in Enum.GetValues(typeof(UsageType)))
					{
						foreach (var pair in aggregatedLogCollection[batchLog])
						{
							logCount++;
							BelreVo.Utilities.Atlas.Log.Debug($"Log Data {logCount}: {pair.Key} isLegacy: {IsLegacyFormula(pair.Key)}");

							// With the default size 20, the thread sleeps _BatchSendInterval ms
							// (70 by default) before the 20th, 40th and later records, so 45
							// distinct formulas cause two pauses.
							if (logCount % _BatchSize == 0)
							{
								System.Threading.Thread.Sleep(_BatchSendInterval);
							}

							BelreVo.Utilities.Atlas.Log.Usage(batchLog.ToString(), new Dictionary<string, string>
							{
								{ "__clp_index", "fdslive_usage_log" },
								{ "formulaName", pair.Key },
								{ "isLegacyFormula", "@JSON:" + IsLegacyFormula(pair.Key).ToString().ToLowerInvariant() },
								{ "workbookName", workbookName },
								{ "workbookPath", workbookPath },
								{ "usageCount", "@JSON:" + pair.Value.ToString() },
							});
						}
					}
					BelreVo.Utilities.Atlas.Log.Debug($"LogCount: {logCount}");
				}
			}
			catch (Exception e)
			{
				// Any failure while aggregating or sending is reported as a single usage error
				// record carrying the exception message.
				LogUsageError("Exception: " + e.Message);
			}
		}
	}
}
