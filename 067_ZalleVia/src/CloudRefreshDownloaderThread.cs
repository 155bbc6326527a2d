/*
 * Starts CloudRefreshDownloader's Start on one background thread, and logs any exception that
 * escapes it, which ends the thread.
 */
using System;
using System.Threading;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
	public static class CloudRefreshDownloaderThread
	{
		private static Thread _downloaderThread;
		private static CloudRefreshDownloader _downloader = new CloudRefreshDownloader();

		public static void Start()
		{
			// A second call while the thread is alive does nothing, so at most one downloader
			// thread runs from this class.
			if (_downloaderThread != null && _downloaderThread.IsAlive)
				return;

			_downloaderThread = new Thread(RunDownloadThread)
			{
				IsBackground = true,
				Name = "OfficeRefresh API Downloader"
			};

			_downloaderThread.Start();
		}

		private static void RunDownloadThread()
		{
			try
			{
				_downloader.Start();
			}
			catch (Exception exception)
			{
				Log.Error(exception);
			}
		}
	}
}
