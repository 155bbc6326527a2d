/*
 * GUI request for RunSeriesLookup. It sends a JSON adapter string as an encoded argument and the
 * parent window handle as a raw one.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class RunSeriesLookupRequest : GuiServiceRequest
	{
		private const string FunctionName = "RunSeriesLookup";
		private string _jsonAdapter;

		public RunSeriesLookupRequest(string jsonAdapter)
		{
			_jsonAdapter = jsonAdapter;
		}

		/// <summary>
		/// Replaces the base PARENT_HWND argument, so the handle travels only as the unencoded
		/// PARENT pair.
		/// </summary>
		public override IDictionary<string, string> Arguments
		{
			get
			{
				return new Dictionary<string, string> { ["JSON_ADAPTER"] = _jsonAdapter };
			}
		}

		public override IDictionary<string, string> RawArguments
		{
			get
			{
				return new Dictionary<string, string> { ["PARENT"] = ParentHwnd.ToString() };
			}
		}

		public override string Function => FunctionName;
	}
}
