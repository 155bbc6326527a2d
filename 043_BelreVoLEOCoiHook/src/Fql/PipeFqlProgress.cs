/*
 * Turns DataService progress text into a percentage and passes it to the supplied callback; parse
 * failures are logged and dropped instead of thrown.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using System;
using System.Globalization;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Fql
{
	internal class PipeFqlProgress : IProgressCallback
	{
		public PipeFqlProgress(Action<double> callback)
		{
			_callback = callback;
		}

		public void OnUpdateReceived(string response)
		{
			try
			{
				Utilities.Atlas.Log.Debug("Got progress update for pass: " + response);

				// Expects "done/total": for "3/4" the callback receives 100 * 3 / 4 = 75.
				var tokens = response.Split(new [] {'/'}, 2);
				var passesCompleted = double.Parse(tokens[0], CultureInfo.InvariantCulture);
				var totalPasses = double.Parse(tokens[1], CultureInfo.InvariantCulture);
				_callback(100 * passesCompleted / totalPasses);
			}
			catch (Exception ex)
			{
				BelreVo.Utilities.Atlas.Log.Error("Error handling progress update from DataService", ex);
			}
		}

		private readonly Action<double> _callback;
	}
}
