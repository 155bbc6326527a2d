/*
 * Calls a caller-supplied upload action when crash dump (.dmp) files appear in the Logs folder
 * under the cache directory. Start runs it once if dumps already exist, then a FileSystemWatcher
 * reacts to newly created ones. New-file events go through a shared Debounce built with
 * DebounceBufferTime. Each upload first waits until the dump can be opened exclusively. Errors are
 * logged rather than thrown.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Abstractions;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
	public static class CrashDumpUploader
	{
		private static Action _uploadAction;
		private static Debounce _bufferedDebounceUpload;

		private const int TimeOutFileAvailable = 10000;
		private const int FrqTimeOut = 500;
		private const int DebounceBufferTime = 10000;

		/// <summary>
		/// Calls the stored action with no file path. Exceptions are logged, so the caller at
		/// startup or in the watcher callback carries on.
		/// </summary>
		private static void DoUpload()
		{
			try
			{
				// Start upload action
				_uploadAction();
			}
			catch (Exception exception)
			{
				Log.Error("error during 'auto upload diagnostic' invoke action", exception);
			}
		}

		public static void Start(Action doUpload)
		{
			var pathCacheLog = "";
			_uploadAction = doUpload;

			pathCacheLog = Path.Combine(FileLocations.CacheDir, "Logs");

			// With no Logs folder the method returns before the watcher is created, so dumps
			// written later are never noticed.
			if (!Directory.Exists(pathCacheLog))
			{
				return;
			}

			try
			{
				var logFiles = Directory.GetFiles(pathCacheLog, "*.dmp");
				if (logFiles?.Length > 0)
				{
					DoUpload();
				}
			}
			catch (Exception exception)
			{
				Log.Error("check/upload dmp file at the startup of ZalleVia failed", exception);
			}

			WatchDmpFiles(pathCacheLog);
		}

		private static void WatchDmpFiles(string pathCacheLog)
		{
			try
			{
				var watcher = new FileSystemWatcher();
				_bufferedDebounceUpload = new Debounce(DebounceBufferTime);

				watcher.Path = pathCacheLog;
				watcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.LastWrite | NotifyFilters.LastAccess;
				watcher.Filter = "*.dmp";
				watcher.EnableRaisingEvents = true;

				watcher.Created += (sender, e) =>
				{
					try
					{
						var dmpFilePath = e.FullPath;

						_bufferedDebounceUpload.FireEvent(() =>
						{

							// Dumps created while this upload runs raise no Created event, so they
							// start no further upload.
							watcher.EnableRaisingEvents = false;

							DmpUpload(dmpFilePath);

							watcher.EnableRaisingEvents = true;
						});
					}
					catch (Exception exception)
					{
						Log.Error("watcher created event raised an error", exception);
					}
				};
			}
			catch (Exception exception)
			{
				Log.Error("watch dmp files failed", exception);
			}
		}

		private static void DmpUpload(string dmpFilePath)
		{
			// Makes 20 tries: the 10000 ms budget drops by 500 each pass, with a 500 ms sleep
			// after each locked check. If the file stays locked for about 10 seconds, nothing is
			// uploaded.
			for (var timeOutFile = TimeOutFileAvailable; timeOutFile > 0; timeOutFile -= FrqTimeOut)
			{
				if (IsFileAvailable(dmpFilePath))
				{
					DoUpload();

					break;
				}

				System.Threading.Thread.Sleep(FrqTimeOut);
			}
		}

		[DebuggerStepThrough]
		private static bool IsFileAvailable(string filename)
		{
			try
			{
				// Opening with FileShare.None throws IOException while another handle holds the
				// file, for example while the dump is still being written. Other exception types
				// are not caught here.
				using (File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.None))
				{
					return true;
				}
			}
			catch (IOException)
			{
				return false;
			}
		}
	}
}
