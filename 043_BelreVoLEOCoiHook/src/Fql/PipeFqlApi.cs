using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Microsoft.VisualBasic.Devices;
using System;
using System.Collections.Generic;
using System.Globalization;

using System.Linq;

using IExecutor = BelreVo.Interop.DataService.IExecutor;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Sends =FDS requests through BelreVo's DataService PIPE.
	/// </summary>
	internal class PipeFqlApi : BasePipeFqlApi
	{
		/// <summary>
		/// Fetch synchronous the results of =FDS requests
		/// </summary>
		public IFqlResponse Fetch(FdsFormula formula)
		{
			IResponse response;
			if (!RefreshSession(formula, out response))
			{
				return null;
			}
			var responses = ProcessResponse(response);
			// Assumes at least one result; an empty list throws InvalidOperationException, which
			// the synchronous fetch turns into FqlError.
			return responses.First().Response;
		}

		/// <summary>
		/// Sends request asynchronously
		/// </summary>
		public IReceiver FetchAsync(IEnumerable<FdsFormula> formulas, IProgressCallback progressCallback)
		{
			IRequest request = CreateRequest(formulas);
			// Requires an existing session, so a session must have been created first, for example
			// by GetOnline.
			_session.AddSessionId(request);
			request.SetProgressCallback(progressCallback);
			return _executor.AsyncExecute(request, null);
		}

		/// <summary>
		/// This method takes a response and extracts the individual =FDS results from it.
		/// </summary>
		/// <param name="response"></param>
		/// <returns>The results, or an empty list if the request failed or could not be processed.</returns>
		public IEnumerable<PipeFqlResponse> ProcessResponse(IResponse response)
		{
			try
			{
				var responses = response.RequestSucceeded()
					? JsonConvert.DeserializeObject<List<PipeFqlResponse>>(response.DataAsString,
						new FqlJsonConverter())
					: new List<PipeFqlResponse>();

				return responses;
			}
			catch (OutOfMemoryException exception)
			{
				Log.Error("Ran out of memory processing =FDS response", exception);

				// Upload telemetry to identify where this is happening
				var computerInfo = new ComputerInfo();
				// Divides bytes by 1048576 to get MiB.
				var physicalMemory = computerInfo.TotalPhysicalMemory / 1048576;
				// Throws if the Content-Length header is missing, and that exception escapes this
				// catch block.
				var responseLength = int.Parse(response.GetHeaderValue("Content-Length"), CultureInfo.InvariantCulture);
				var usageData = new Dictionary<string, string>
				{
					{"APP", "Microsoft Excel"},
					{"Action", "FdsOutOfMemory"},
					{"RAM", $"@JSON:{JsonConvert.SerializeObject(physicalMemory)}"},
					{"ResponseLength", $"@JSON:{JsonConvert.SerializeObject(responseLength)}"}
				};
				Log.Usage("LEO", usageData);

				return new List<PipeFqlResponse>();
			}
			catch (Exception e)
			{
				Log.Error("Error processing =FDS response", e);
				return new List<PipeFqlResponse>();
			}
		}
	}
}
