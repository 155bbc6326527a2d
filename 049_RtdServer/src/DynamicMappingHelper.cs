/*
 * Fetches JSON configuration text and turns it into read-only string dictionaries.
 * FetchResourceUsingWfs is one source for that text: it asks the WorkstationFiles service for a
 * file in a fixed folder and returns the body, or null on failure. The two parsers take the fetch
 * step as a delegate, so the source can be swapped. Both parsers are all-or-nothing: a missing
 * value, a duplicate key or a parse error is logged and returns an empty dictionary, never a
 * partial one.
 */
using System;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json.Linq;
using SysCollection = System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;

namespace RtdServer
{
	public static class DynamicMappingHelper
	{
		public static string FetchResourceUsingWfs(string filename)
		{
			try
			{
                var executor = new Executor();
				var service = "WorkstationFiles";
				// The folder already ends in a slash, so a file name "codes.json" becomes
				// real_time/config/2016_1/codes.json.
				var workStationRequest = executor.CreateRequest(service, System.IO.Path.Combine("real_time/config/2016_1/", filename));

				// hit AA to fetch the file
				var response = executor.Execute(workStationRequest);
				if (response.RequestSucceeded())
				{					
					return response.DataAsString;
				}

				Log.Error($"Unable to fetch '{filename}' using '{service}' service. Status code: {response.StatusCode} - Status: {response.StatusText}");

				return null;
			}
			catch (Exception e)
			{
				var logMessage = $"Exception caught while trying to fetch '{filename}' using '{"WorkstationFiles"}'";

				Log.Error(logMessage, e);
				return null;
			}
		}

		/// <summary>
		/// Expects a JSON array of objects: for [{"a":"X","b":"Y"}] with key property a and value
		/// property b, the result maps X to Y. A null text from the fetcher makes parsing throw,
		/// which also gives the empty result.
		/// </summary>
		public static ReadOnlyDictionary<string, object> FetchAndParseMapping(Func<string, string> fetchData, 
			string resourceFileName, string jsonPropNameForKey, string jsonPropNameForValue)
		{
			var errorResult = DictionaryHelper.AsReadOnly(new SysCollection.Dictionary<string, object>());
			try
			{
                var output = new SysCollection.Dictionary<string, object>();
                var data = JArray.Parse(fetchData(resourceFileName)).Children();

				foreach (var token in data)
				{
					var key = token.Value<string>(jsonPropNameForKey);
					var value = token.Value<string>(jsonPropNameForValue);

					if (String.IsNullOrEmpty(key) || String.IsNullOrEmpty(value))
					{
						var logMessage = string.Format(CultureInfo.InvariantCulture, 
							"A key or value was not found while parsing dynamic mapping from file '{0}' which was fetched using WorkstationFileService", resourceFileName);

						Log.Error(logMessage);
						return errorResult;
					}

					// Add throws on a repeated key, and the catch turns that into the empty
					// result.
					output.Add(key, value);
				}

				return DictionaryHelper.AsReadOnly(output);
			}
			catch (Exception e)
			{
				var logMessage = string.Format(CultureInfo.InvariantCulture, 
					"Unable to parse dynamic mapping from file '{0}' using WorkstationFileService", resourceFileName);

				Log.Error(logMessage, e);
				return errorResult;
			}
		}

		/// <summary>
		/// Expects an object whose results property is itself an object. Each property name becomes
		/// a key, and the named field inside its value becomes the value. For example,
		/// {"results":{"N":{"code":"X"}}} with code maps N to X. A missing results property fails
		/// inside the try and yields the empty result.
		/// </summary>
		public static ReadOnlyDictionary<string, object> FetchAndParseExchMetaData(Func<string, string> fetchData,
			string resourceFileName, string jsonPropNameForValue)
		{
			var errorResult = DictionaryHelper.AsReadOnly(new SysCollection.Dictionary<string, object>());
			try
			{
				var output = new SysCollection.Dictionary<string, object>();
				var data = JObject.Parse(fetchData(resourceFileName))["results"].Children();

				foreach (var token in data)
				{
					var value = (JProperty)token;
					var key = value.Name;					
					var symbolCode = token.First.Value<string>(jsonPropNameForValue);

					if (String.IsNullOrEmpty(key) || String.IsNullOrEmpty(symbolCode))
					{
						var logMessage = string.Format(CultureInfo.InvariantCulture,
							"A key or value was not found while parsing dynamic mapping from file '{0}' which was fetched using WorkstationFileService", resourceFileName);

						Log.Error(logMessage);
						return errorResult;
					}

					output.Add(key, symbolCode);
				}

				return DictionaryHelper.AsReadOnly(output);
			}
			catch (Exception e)
			{
				var logMessage = string.Format(CultureInfo.InvariantCulture,
					"Unable to parse dynamic mapping from file '{0}' using WorkstationFileService", resourceFileName);
				
				Log.Error(logMessage, e);
				return errorResult;
			}
		}

	}
}
