using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json.Linq;
using System;

namespace RtdServer
{
	/// <summary>
	/// Reads the user's home exchange preference and builds exchange-qualified tickers.
	/// </summary>
	public class HomeExchangeSettingHelper
	{
		/// <summary>
		/// Returns the "Home ISO" value from the marquee settings section, or null when the key is
		/// absent or any step fails; callers must handle null.
		/// </summary>
		public static string GetHomeExchangeSetting()
		{
			try
			{
                var executor = new Executor();
                var workStationRequest = executor.CreateRequest("UserSettings", "settings");
				workStationRequest.HttpMethod = HttpMethod_t.kHttpMethodGet;
				workStationRequest.SetParameter(ParameterType_t.PT_QUERYSTRING, "section", "_MARQUEE_SETTINGS");

				IResponse response = executor.Execute(workStationRequest);

				if (!response.RequestSucceeded())
				{
					throw new Exception(String.Format("Failure while trying to retrieve user settings: Code = {0}, Message = {1}-{2}",
						response.StatusCode, response.StatusText, response.DataAsString));
				}
				
				string responseData = response.DataAsString;
			
				JToken homeIsoParameter = null; 
				JObject.Parse(responseData).TryGetValue("Home ISO", out homeIsoParameter);
				
				return homeIsoParameter != null ? homeIsoParameter.ToString() : null;

			}
			catch (Exception ex)
			{
				Log.Error("An error occurred during retrieval of Home ISO preference ", ex);
				// Every failure, including a failed request or unparsable JSON, ends here as null
				// after being logged.
				return null;
			}
		}

		/// <summary>
		/// A ticker that already contains "-" is returned unchanged, so "ABC-X" stays as it is
		/// instead of becoming "ABC-X-Y".
		/// </summary>
		public static string AppendExchangeSuffixToTicker(string ticker, string suffix)
		{
			//In the event to ticker already contains "-" do not append the suffix again.
			//This check is done to avoid duplicate appending of suffixes to tickers based on the cell less marquee or worksheet marquee..
			return string.IsNullOrEmpty(ticker) || ticker.Contains("-") || string.IsNullOrEmpty(suffix) ? ticker : ticker + "-" + suffix;
		}
	}
}
