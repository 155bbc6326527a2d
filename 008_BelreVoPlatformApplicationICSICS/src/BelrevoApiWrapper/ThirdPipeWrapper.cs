/*
 * Turns each call into a request to a named service and runs it through a fresh Executor. Each
 * method creates the request from a service name and a second string, which is either empty, a
 * fixed word, or a built path or query. Inputs go in as typed parameters, in that string, or as a
 * byte body, and the Executor's response is returned as is. Access checks go through one static
 * CaccessService behind a lock, so all instances share it and serialize their calls. FetchFql uses
 * a separate FQL client instead.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.DataServices;
using IRequest = BelreVo.Interop.DataService.IRequest;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper
{
	/// <summary>
    /// Acts as a proxy to third pipe Belrevo API calls
    /// </summary>
	internal class ThirdPipeWrapper : IThirdPipeWrapper
	{
		/// <summary>
		/// Service names passed as the first argument of CreateRequest.
		/// </summary>
		private const string SnapshotServiceRequest = "DFSnapshot";
		private const string TickHistoryRequest = "TickHistory";
		private const string TimeSaleService = "TS";
		private const string ResolveBenchmarksRequest = "BenchmarkResolve";
		/// <summary>
		/// Static, so every ThirdPipeWrapper instance shares this single wrapped service.
		/// </summary>
		private static readonly CaccessServiceWrapper _caccessServiceWrapper = new CaccessServiceWrapper ();
		private const string WorkstationFilesRequest = "WorkstationFiles";
		private const string UserSettingsRequest = "UserSettings";
		private const string IcsServiceRequest = "interactive-charting-pc";
		private const string EaServiceRequest = "interactive-charting-ea";

		/// <summary>
		/// Wraps one CaccessService so that HasCode and HasSuperClientAccess calls never run on it
		/// at the same time.
		/// </summary>
		private class CaccessServiceWrapper
		{
			private readonly object _serviceLock = new object ();
			private CaccessService _service = new CaccessService ();

			public bool HasCode(string code)
			{
				lock ( _serviceLock )
				{
					return _service.HasCode ( code );
				}
			}

			public bool HasSuperClientAccess()
			{
				lock ( _serviceLock )
				{
					return _service.HasSuperClientAccess ();
				}
			}
		}

		public bool HasSuperClientAccess()
		{
			return _caccessServiceWrapper.HasSuperClientAccess ();
		}

		public bool HasCAccessCode(string code)
		{
			return _caccessServiceWrapper.HasCode ( code );
		}

		public IResponse GetSnapshotServiceResponse(IEnumerable<ThirdPipeRequestParameter> requestParameters)
		{
			Contract.Requires(requestParameters != null);

			var executor = new Executor ();
			var request = executor.CreateRequest ( SnapshotServiceRequest, string.Empty );

			// Parameters are applied in enumeration order; an empty sequence still sends a request
			// with no parameters.
			foreach ( var parameter in requestParameters )
			{
                request.SetParameter(parameter.ParameterType, parameter.ParameterName, parameter.ParameterValue);
			}

			return executor.Execute ( request );
		}

		public IResponse GetTickHistory(IEnumerable<ThirdPipeRequestParameter> requestParameters)
		{
			var executor = new Executor ();
			var request = executor.CreateRequest ( TickHistoryRequest, string.Empty );

			foreach ( var parameter in requestParameters )
			{
				request.SetParameter ( parameter.ParameterType, parameter.ParameterName, parameter.ParameterValue );
			}

			return executor.Execute ( request );
		}

		public IResponse GetChartingServiceResponse(IEnumerable<ThirdPipeRequestParameter> requestParameters)
		{
			var executor = new Executor ();
			// The time-and-sales service gets "chart" as its second argument, unlike the other
			// parameter-based requests, which pass an empty string.
			var request = executor.CreateRequest ( TimeSaleService, "chart" );

			foreach ( var parameter in requestParameters )
			{
                request.SetParameter(parameter.ParameterType, parameter.ParameterName, parameter.ParameterValue);
			}

			return executor.Execute ( request );
		}

		public IResponse ResolveBenchmarks(IEnumerable<ThirdPipeRequestParameter> requestParameters)
		{
			var executor = new Executor ();
			var request = executor.CreateRequest ( ResolveBenchmarksRequest, string.Empty );

			foreach ( var parameter in requestParameters )
			{
				request.SetParameter ( parameter.ParameterType, parameter.ParameterName, parameter.ParameterValue );
			}

			return executor.Execute ( request );
		}

		public IResponse GetUserSettingsForSection(string sectionId)
		{
			Contract.Requires ( null != sectionId );

			var executor = new Executor ();
			// The section id is appended as given; for "general" the second argument becomes
			// "settings?section=general".
			var request = executor.CreateRequest ( UserSettingsRequest, "settings?section=" + sectionId );

			return executor.Execute ( request );
		}

		public IResponse RequestWFSFile(string filePath)
		{
			var executor = new Executor ();
			// The file path itself is the second argument and no parameters are added.
			var request = executor.CreateRequest ( WorkstationFilesRequest, filePath );

			return executor.Execute ( request );
		}

		public IResponse ExecuteEaServiceMethod(EaServiceRequest eaRequest)
		{
			var executor = new Executor ();
			var request = executor.CreateRequest ( EaServiceRequest, eaRequest.RestfulEndPoint );
			request.HttpMethod = eaRequest.HttpMethod;
			// A serialized body is attached only for POST and PUT; other HTTP methods are sent
			// without Data.
			if ( request.HttpMethod == HttpMethod_t.kHttpMethodPost || request.HttpMethod == HttpMethod_t.kHttpMethodPut )
			{
				request.Data = Encoding.UTF8.GetBytes ( eaRequest.SerializeRequest () ).ToArray ();
			}

			return executor.Execute ( request );
		}

		public IResponse ExecuteIcsServiceMethod(IEnumerable<ThirdPipeRequestParameter> requestParameters)
		{
			var executor = new Executor ();
			var request = executor.CreateRequest ( IcsServiceRequest, string.Empty );

			// The body is built from Base64 pieces joined by "&": the pairs a=b and c=d become
			// "a=b" → "YT1i" and "c=d" → "Yz1k", giving "YT1i&Yz1k".
			var allDataBytes = new List<byte>();
			var separator = Encoding.UTF8.GetBytes ( "&" );

			foreach (var parameter in requestParameters)
			{
				var stringBuilder = new StringBuilder ();
                stringBuilder.Append(parameter.ParameterName);
				stringBuilder.Append ( "=" );
                stringBuilder.Append(parameter.ParameterValue);
				var formattedParam = Convert.ToBase64String ( Encoding.UTF8.GetBytes ( stringBuilder.ToString () ) );
				// Every piece is non-empty (it holds at least "="), so the separator goes only
				// before the second and later pieces. With no parameters the body is empty.
				if (allDataBytes.Count > 0) allDataBytes.AddRange ( separator );
				allDataBytes.AddRange ( Encoding.UTF8.GetBytes( formattedParam ) );
			}

			request.Data = allDataBytes.ToArray ();
			return executor.Execute ( request );
		}

        public IResponse GetIntradayLimits()
        {
            var executor = new Executor ();
            // Intraday limits use the tick-history service, with the single string parameter
            // get_limit=ALL.
            var request = executor.CreateRequest(TickHistoryRequest, string.Empty);

            request.SetParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "get_limit", "ALL");

            return executor.Execute(request);
        }

		public IResponse GetMarketTime(string ticker, string reqId)
		{
			var executor = new Executor();
		    // Ticker and request id are concatenated into the query; ticker "X" and id "7" give
		    // "market_hours?symbol=X&request_id=7".
		    var request = executor.CreateRequest(TimeSaleService, "market_hours?symbol=" + ticker +"&request_id=" + reqId);

			return executor.Execute(request);
		}

        public BelreVo.Interop.FQLDLL.IResponse FetchFql(BelreVo.Interop.FQLDLL.IRequestBase req)
        {
            // A new FQL client is created per call, and its app name is set before Fetch.
            var client = new BelreVo.Interop.FQLDLL.Client (); 
            client.SetAppName("INTERACTIVE_CHARTING");
            return client.Fetch ( req );
        }
    }
}
