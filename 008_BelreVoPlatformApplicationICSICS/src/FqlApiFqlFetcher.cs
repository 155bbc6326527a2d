using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.FQLDLL;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	/// <summary>
	/// An implementation of IRawFqlFetcher that uses the ThirdPipe Fql API.
	/// </summary>
	public class FqlApiFqlFetcher : IRawFqlFetcher
	{
		private static readonly ILog Log = LogManager.GetLogger(typeof(FqlApiFqlFetcher));

		private const string DataDirectRequestKeyMetadataName = "X-DataDirect-Request-Key";

		private readonly ILoggingService _loggingService;

		/// <param name="loggingService">This is used because the logger needs to know about the request id</param>
		public FqlApiFqlFetcher(ILoggingService loggingService)
		{
			Contract.Requires(loggingService != null);
			_loggingService = loggingService;
		}

		/// <summary>
		/// Executes a combined batch of initial and data requests with the Fql API.
		/// </summary>
		public Dictionary<FqlRequest, List<Object>> Execute(IEnumerable<FqlRequest> initialRequests, IEnumerable<FqlRequest> dataRequests, bool bypassCache)
		{
			// Initial requests are sent first in the same batch, but their results are dropped.
			// Only data requests appear in the returned dictionary.
			Contract.Requires(initialRequests != null);
			Contract.Requires(dataRequests != null);

			var initialRequestList = initialRequests.ToList();
			var dataRequestList = dataRequests.ToList();

			IResponse response = null;
			try
			{
				// Preserving the order is what lets response index i be matched back to request i.
				var request = new RequestListClass
				{
					PreserveOrder = true
				};

				RequestAdd(request, initialRequestList);
				RequestAdd(request, dataRequestList);

				Func<ThirdPipeCall> thirdPipeCallFormatter = () =>
				{
					string requestKey;
					try
					{
						// This runs only after TimeAction has finished the fetch, so response
						// should already be assigned. If reading the metadata fails, the logged
						// key is empty.
						requestKey = response.get_Metadata(DataDirectRequestKeyMetadataName);
					}
					catch (Exception)
					{
						// Suppress exception
						requestKey = string.Empty;
					}

					return new ThirdPipeCall(LoggingConstants.FqlFetch, requestKey);
				};
				((IBaseLogInfoManager)_loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey)).TimeAction(LoggingConstants.ThirdPipe, () => { response = FetcherWrapper.ThirdPipeWrapper.FetchFql(request); }, thirdPipeCallFormatter);

				// If the status is good, the output is assumed to be the correct length.
				if (response.Status != ResponseStatus.responseStatusGood)
				{
					// some vectors in the batch request(s) had a bad status, the response will have no data
					// we may have received some data back, but cannot tell which vector(s) failed, so just "fail" the whole thing
					throw new ApplicationException("The FqlApi failed to process an Fql batch.");
				}

				// A count mismatch would misalign requests and results, so the whole batch is
				// failed.
				if (response.Count != initialRequestList.Count + dataRequestList.Count)
				{
					throw new ApplicationException(String.Format("The FqlApi returned an incorrectly sized result set. {0} requests, {1} responses", initialRequestList.Count + dataRequestList.Count, response.Count));
				}
			}
			catch (Exception e)
			{
				// Every error, including errors from the fetch itself, is turned into a result
				// where each data request gets a single NA value. No exception reaches the caller.
				return HandleFqlResponseError(dataRequestList, e);
			}

			var results = new Dictionary<FqlRequest, List<Object>>();

			// This starts after the initial requests. For example, with 2 initial and 3 data
			// requests, responses 2 to 4 map to data requests 0 to 2.
			for (var i = initialRequestList.Count; i < response.Count; i++)
			{
				// Duplicate data requests that compare equal overwrite each other, and the last
				// one wins.
				results[dataRequestList[i - initialRequestList.Count]] = ProcessVector(response.get_Item(i));
			}

			return results;
		}

		private static Dictionary<FqlRequest, List<Object>> HandleFqlResponseError(List<FqlRequest> dataRequestList, Exception e)
		{
			var results = new Dictionary<FqlRequest, List<Object>>();

			Log.LogException(e);
			
			/* Occurs when:
				At least one request had a bad Status. 
				Even if the item is not in error itself, we cannot send back any results in a FQL batch if any items failed.
			*/

			foreach (var req in dataRequestList)
			{
				results[req] = new List<object> { FailValue() };
			}

			return results;
		}

		private static void RequestAdd(IRequestList request, IEnumerable<FqlRequest> fqlRequests)
		{
			foreach (var req in fqlRequests)
			{
				// Request codes are upper-cased with the invariant culture before they are sent.
				var upCase = req.RequestCode.ToUpper(System.Globalization.CultureInfo.InvariantCulture);
				request.Add(req.Ticker, upCase);
			}
		}

		private static List<Object> ProcessVector(IResult result)
		{
			var rets = new List<Object>();

			if (result.Status == ResultStatus.resultStatusFailed)
			{
				rets.Add(FailValue());
			}
			else
			{
				foreach (IRow row in result)
				{
					// A missing record is not filled out with an NA; it is just returned with 0 columns.
					if (row.Count > 0)
					{
						// Only the first column of each row is kept.
						rets.Add(row[0]);
					}
					else
					{
						// A completely empty request will be failed (due to all fields being failed), where is a partial record will not be.
						// We decided that this situation is to be treated as a failed field as not to confuse the students.
						rets.Add(FailValue());
					}
				}
			}
			return rets;
		}
		private static Object FailValue()
		{
			// Failures are reported as a float NA value, never as null.
			return NA.NAFromT<float>();
		}
	}
}
