using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

using System.Linq;
using System.Text;

using IExecutor = BelreVo.Interop.DataService.IExecutor;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Sends =FDS requests through BelreVo's DataService PIPE.
	/// </summary>
	internal class BasePipeFqlApi
	{
		protected PipeFqlSession _session;

		protected readonly IExecutor _executor = new ExecutorClass();

		/// <summary>
		/// The DataService Interop uses the BelreVo Connection Center.
		/// <para>
		/// If this is the first time using the DataService Interop, it may trigger
		/// BelreVo Connection Center to try and authenticate a user, which pops
		/// up a window and could cancel the save/load operation. Manually calling
		/// GetOnline() before a save or load will authenticate the user properly. 
		/// </para>
		/// </summary>
		public bool GetOnline()
		{
			try
			{
				IResponse response;
				// The formula has an empty name and the text "1", so the session is tied to a
				// request that holds one formula.
				return RefreshSession(new FdsFormula("", "1", null), out response);
			}
			catch (Exception ex)
			{
				// Any failure while connecting, including a cancelled sign-in window, is logged
				// and reported as being offline, never thrown.
				BelreVo.Utilities.Atlas.Log.Error("Error getting online", ex);
				return false;
			}
		}

		/// <summary>
		/// Creates a request to FQL Server
		/// </summary>
		protected IRequest CreateRequest(IEnumerable<FdsFormula> formulas, bool allowResync = false)
		{
			IRequest req = _executor.CreateRequest("equalsfdsfql", "");
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "STRING_NA", "true");
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "APP", "DATA_REQUEST_STREAM");
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "PRESERVE_ORDER", "");
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "FQL_REPORT_STATUS", "");
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "ATTRIBUTES", "links");

			// Formulas that fail quote validation are dropped here, so the server can receive
			// fewer expressions than were passed in.
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "SYMBOL_EXPRS", CreateQueryParameter(formulas));
			req.SetParameter(ParameterType_t.PARAMTYPE_HEADER, "CODEPAGE", Convert.ToString(WinApi.GetACP(), CultureInfo.InvariantCulture));

			// The three values are milliseconds handed to the DataService library's long-running
			// request support.
			req.EnableLongRunningRequest(3000, 15000, 30000);
			req.SetAllowResync(allowResync);

			return req;
		}

		/// <summary>
		/// Aggregates a sequence of queries into a string that we can send in the
		/// SYMBOL_EXPRS header portion of the request.
		/// </summary>
		private static string CreateQueryParameter(IEnumerable<FdsFormula> formulas)
		{
			// Each valid query key is followed by ";;", so two keys a and b become "a;;b;;", and
			// an empty or fully rejected list gives "".
			return string.Concat(formulas
				.Select(formula => formula.QueryKey)
				.Where(FqlSyntaxValidation.IsValid)
				.Aggregate(new StringBuilder(), (builder, s) => builder.Append($"{s};;")));
		}

		/// <summary>
		/// Checks if we have an open session with FQL Server otherwise it creates a new session with FQL server.
		/// If for some reason our session gets invalidated forex when we go offline we will undergo resync
		/// </summary>
		protected bool RefreshSession(FdsFormula formula, out IResponse response)
		{
			try
			{
				// N.B. we need to have a single formula in our request before establishing the
				// session with DataService so that the session is properly tied to LEO.
				IRequest request = CreateRequest(new [] { formula }, true);

				// The first call only creates the session and does not check its state.
				if (_session == null)
				{
					_session = new PipeFqlSession(_executor, request);
					return true;
				}

				// SessionID and other required header values have been
				// successfully negotiated at this point.
				var status = _session.CheckState(_executor, request);
				switch (status)
				{
					case PipeFqlSession.State.Valid:
						return true;
					// The replacement request is built without resync, so a second resync attempt
					// is never made.
					case PipeFqlSession.State.Invalid:
						// In this case we want to re-send the request, this time without resync.
						// If we allow resync a second time the user will see that weird banner that
						// says "failed session resynchronization".
						request = CreateRequest(new [] { formula });
						_session = new PipeFqlSession(_executor, request);
						return true;
					case PipeFqlSession.State.Unknown:
						Utilities.Atlas.Log.Warn("Unhandled status code encountered, unable to re-establish the connection");
						return false;
					default:
						// This is raised outside the catch below, which only handles
						// FqlResponseException, so it reaches the caller.
						throw new Exception("Unknown session state encountered: " + status);
				}
			}
			catch (FqlResponseException ex)
			{
				Utilities.Atlas.Log.Error("Could not get create a new FQL session", ex);
				return false;
			}
			finally
			{
				// This runs on every path, including an exception, so response always reflects
				// whatever session exists, or null if none does.
				response = _session == null ? null : _session.LastResponse;
			}
		}
	}
}
