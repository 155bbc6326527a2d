/*
 * Collects favorite-change requests in a static dictionary and sends them to ServiceManager in
 * batches. ChangeFavoriteRequest merges each request into the dictionary under a lock, then calls
 * FireEvent on the buffered firer. The firer was built with AsyncChangeFavoriteRequest as its
 * callback, which snapshots and clears the dictionary and sends the copy on a background worker.
 * When the sidebar closes, the timer is stopped and anything still pending is sent synchronously
 * on the calling thread.
 */
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
	public class ChangeFavoriteBuffer
	{
		static private BufferedEventFirer _bufferedChangeFavorites;
		/// <summary>
		/// Keyed by formula name, screening flag and source. The value keeps the Original favorite
		/// flags of the first buffered request and the Changed flags of the latest one.
		/// </summary>
		static private Dictionary<string, ChangeFavoriteRequestArgs> _bufferedList;

		static ChangeFavoriteBuffer()
		{
			_bufferedList = new Dictionary<string, ChangeFavoriteRequestArgs>();

			// The 4000 and the callback are handed to the firer, and StopTimer is called on it
			// before each synchronous flush.
			_bufferedChangeFavorites = new BufferedEventFirer(AsyncChangeFavoriteRequest, 4000);
			// The static constructor subscribes once, and the handler removes itself on its first
			// call.
			Globals.SidebarClosing += OnSidebarClosing;
		}

		static private void AsyncChangeFavoriteRequest(object sender, EventArgs ee)
		{
			if (!_bufferedList.Any())
			{
				return;
			}

			try
			{
				var copyList = new List<ChangeFavoriteRequestArgs>();
				// Copying and clearing under one lock means a request added concurrently by
				// ChangeFavoriteRequest lands either in this batch or in the next, and is not
				// dropped between the copy and the clear.
				lock (_bufferedList)
				{
					foreach (var kvp in _bufferedList)
					{
						copyList.Add(kvp.Value);
					}
					_bufferedList.Clear();
				}

				TPLogger.Info("Changing Favorites");

				// The worker only touches copyList, which nothing else references, so new requests
				// can keep filling the dictionary; service exceptions are logged inside DoWork.
				BackgroundWorker bgw = new ContextCheckingBackgroundWorker();
				bgw.DoWork += delegate(Object o, DoWorkEventArgs e)
				{
					try
					{
						ServiceManager.ChangeFavorite(new ChangeFavoriteListArgs(copyList));
					}
					catch (Exception ex)
					{
						TPLogger.Error(ex);
					}
				};

				bgw.RunWorkerAsync();

			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		static public void ChangeFavoriteRequest(ChangeFavoriteRequestArgs request)
		{
			lock (_bufferedList)
			{
				CheckListAndUpdate(request);
			}
			_bufferedChangeFavorites.FireEvent(_bufferedList, EventArgs.Empty);
		}

		private static string MakeRequestKey(ChangeFavoriteRequestArgs request)
		{
			// For example, FormulaName "P_PRICE", IsScreening false and Source "Personal" give
			// "P_PRICE:False:Personal".
			return request.FormulaName + ":" + request.IsScreening + ":" + request.Source;
		}

		private static void CheckListAndUpdate(ChangeFavoriteRequestArgs changeRequest)
		{
			var requestKey = MakeRequestKey(changeRequest);

			ChangeFavoriteRequestArgs originalRequest;
			if (_bufferedList.TryGetValue(requestKey, out originalRequest))
			{
				// A change that returns both flags to where they started cancels out: personal
				// false→true, then true→false, removes the entry, so nothing is sent.
				if (originalRequest.OriginalPersonalFavorite == changeRequest.ChangedPersonalFavorite &&
					originalRequest.OriginalClientFavorite == changeRequest.ChangedClientFavorite)
				{
					_bufferedList.Remove(requestKey);
					return;
				}
				
				// Otherwise the first buffered object is updated in place, so its Original values
				// still describe the state before any buffered change.
				originalRequest.ChangedClientFavorite = changeRequest.ChangedClientFavorite;
				originalRequest.ChangedPersonalFavorite = changeRequest.ChangedPersonalFavorite;
			}
			else
			{
				_bufferedList.Add(requestKey, changeRequest);
			}
		}

		/// <summary>
		/// Sends the buffered favorite changes synchronously.
		/// </summary>
		static public void FlushSynchronousFavoriteRequest()
		{
			// The timer is stopped before sending, and the service call then blocks the caller
			// until it returns.
			_bufferedChangeFavorites.StopTimer();
			if (!_bufferedList.Any())
			{
				return;
			}

			try
			{
				var copyList = new List<ChangeFavoriteRequestArgs>();
				lock (_bufferedList)
				{
					foreach (var kvp in _bufferedList)
					{
						copyList.Add(kvp.Value);
					}
					_bufferedList.Clear();
				}
				
				TPLogger.Info("Changing Favorites");

				ServiceManager.ChangeFavorite(new ChangeFavoriteListArgs(copyList));
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		static private void OnSidebarClosing(object sender, EventArgs e)
		{
			// Unsubscribing first makes the flush run once per subscription.
			Globals.SidebarClosing -= OnSidebarClosing;
			try
			{
				_bufferedChangeFavorites.StopTimer();
				FlushSynchronousFavoriteRequest();
			}
			catch (Exception ex)
			{ 
				TPLogger.Error(ex);
			}
		}
	}
}
