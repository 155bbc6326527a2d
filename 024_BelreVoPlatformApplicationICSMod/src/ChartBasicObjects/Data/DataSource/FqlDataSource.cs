/*
 * Runs one FQL request cycle for an X/Y series and turns the results into data points.
 * RequestUpdate passes the definitions and parameters to Utilities.ParseFqlDefinitions, adds one
 * request for each of the X and Y codes to a shared FqlGroup and raises SubstitutedFqlItemUpdated.
 * ProcessUpdate later reads both results back from the same group, converts date-typed vectors,
 * pairs them into points and raises DataSourceUpdated. The _requestAdded flag enforces this order:
 * only one request can be pending, and ProcessUpdate does nothing until RequestUpdate has
 * succeeded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.General.Utilities;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
	public class FqlDataSource
	{
		public event EventHandler <FqlDataSourceUpdatedEventArgs> DataSourceUpdated;
		public event EventHandler <SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;

		private const string _envirmentVar = "ICS_ASSERT_DATA_MISMATCH";
		private static bool? _disabled;
		private readonly DataTypes _dataTypes;
		private readonly string _ticker;
		private bool _requestAdded;

		/// <summary>
		/// True only when the user-level ICS_ASSERT_DATA_MISMATCH variable equals 1. The variable
		/// is read on first access and the result is kept, so later changes to it have no effect
		/// for the rest of the process.
		/// </summary>
		private static bool Assert_data_mismatch
		{
			get
			{
				if (!_disabled.HasValue) {
					_disabled = (Environment.GetEnvironmentVariable (_envirmentVar, EnvironmentVariableTarget.User) == "1");
				}
				return _disabled ?? false;
			}
		}

		public FqlDataItemDefinitions FqlItem
		{
			get;
			private set;
		}

		public FqlDataItemDefinitions SubstitutedFqlItem
		{
			get;
			private set;
		}

		public FqlDataSource (FqlDataItemDefinitions Fql, DataTypes types, string ticker)
		{
			Contract.Requires (Fql != null);
			Contract.Requires (ticker != null);

			_dataTypes = types;
			_ticker = ticker;
			_requestAdded = false;
			FqlItem = Fql;
		}

		public bool RequestUpdate (FqlGroup fqlRequests, DataSourceParameter para)
		{
			Contract.Requires (fqlRequests != null);
			Contract.Requires (para != null);
			// A second call before ProcessUpdate returns false and adds no duplicate requests.
			if (_requestAdded) {
				return false;
			}

			if (!FqlItem.IsValid) {
				return false;
			}

			// SubstitutedFqlItem is replaced even when the result is invalid; in that case no
			// request is added and the flag stays clear.
			SubstitutedFqlItem = Utilities.ParseFqlDefinitions (FqlItem, para);
			if (!SubstitutedFqlItem.IsValid) {
				return false;
			}

			fqlRequests.AddRequest (new FqlRequest (_ticker, SubstitutedFqlItem.X.FqlCode,
			                                        SubstitutedFqlItem.CacheTime));
			fqlRequests.AddRequest (new FqlRequest (_ticker, SubstitutedFqlItem.Y.FqlCode,
			                                        SubstitutedFqlItem.CacheTime));

			OnSubstitutedFqlItemUpdated (this, new SubstitutedFqlUpdatedEventArgs (SubstitutedFqlItem));

			_requestAdded = true;
			return true;
		}

		public bool ProcessUpdate (FqlGroup fqlRequests, out DataPoint last)
		{
			Contract.Requires (fqlRequests != null);

			last = null;
			if (!_requestAdded) {
				return false;
			}

			// Results are looked up with new requests built from the same ticker and code, without
			// the cache time used when they were added.
			var xres = fqlRequests.GetResult (new FqlRequest (_ticker, SubstitutedFqlItem.X.FqlCode));
			var yres = fqlRequests.GetResult (new FqlRequest (_ticker, SubstitutedFqlItem.Y.FqlCode));

			// A count mismatch calls Trace.Fail only when the environment switch is on, and is
			// always logged as JSON. Processing then continues with both vectors as they are.
			if (xres.Count != yres.Count) {
				var debugInfos = "X fql code: " + SubstitutedFqlItem.X.FqlCode + Environment.NewLine +
				                 "Y fql code: " + SubstitutedFqlItem.Y.FqlCode;
				if (Assert_data_mismatch) {
					Trace.Fail ("Date/Data series mismatch.  Throwing series out.", debugInfos);
				}

				var fqlResultMissMatchInfo = new FqlResultMissMatchInfo (SubstitutedFqlItem.X.FqlCode, SubstitutedFqlItem.Y.FqlCode,
				                                                         xres.Count, yres.Count);
				LogUsageUtilities.LogAsJsonValue ("FqlResultMissMatch", "Stats", fqlResultMissMatchInfo);
			}

			// The configured types and the runtime types of the result vectors together decide
			// each axis type. That type then controls date conversion and is sent with the event.
			var xtype = DataSourceManager.TranslateTypeIntoDataType (_dataTypes.X, DataVectorHelper.GetType (xres));
			var ytype = DataSourceManager.TranslateTypeIntoDataType (_dataTypes.Y, DataVectorHelper.GetType (yres));

			NormalizeDateResultVector (xres, xtype);
			NormalizeDateResultVector (yres, ytype);

			var points = DataVectorHelper.GetDataPointList (xres, yres);
			last = points.LastOrDefault ();

			var args = new FqlDataSourceUpdatedEventArgs (new DataTypes (xtype, ytype), points);
			OnDataSourceUpdated (this, args);

			// The flag is cleared after the event so the next RequestUpdate can queue a new cycle.
			_requestAdded = false;

			// Returns false when the point list is an NA list, even though subscribers have
			// already been notified.
			return !points.IsNaList ();
		}

		/// <summary>
		/// Rewrites the list in place. For DateTime columns each entry is converted to a string and
		/// parsed with the yyyyMMdd pattern; other types are left unchanged.
		/// </summary>
		public static void NormalizeDateResultVector (IList<object> fetchResults, DataType dataType)
		{
			if (dataType == DataType.DateTime) {
				for (var i = 0; i < fetchResults.Count; i++) {
					fetchResults[i] = NaConvert.Convert<string> (fetchResults[i]).FromyyyyMMddToDateTime ();
				}
			}
		}

		private void OnDataSourceUpdated (object sender, FqlDataSourceUpdatedEventArgs args)
		{
			var handler = DataSourceUpdated;
			if (handler != null) {
				handler (sender, args);
			}
		}

		private void OnSubstitutedFqlItemUpdated (object sender, SubstitutedFqlUpdatedEventArgs args)
		{
			var handler = SubstitutedFqlItemUpdated;
			if (handler != null) {
				handler (sender, args);
			}
		}
	}

	/// <summary>
	/// Payload for the mismatch log entry. Only members marked JsonProperty are serialized, under
	/// the spaced names given.
	/// </summary>
	[JsonObject (MemberSerialization.OptIn)]
	[Serializable]
	class FqlResultMissMatchInfo
	{
		public FqlResultMissMatchInfo (string xfql, string yfql, int xCount, int yCount)
		{
			XFqlCode = xfql;
			YFqlCode = yfql;
			XCount = xCount;
			YCount = yCount;
		}

		[JsonProperty ("X fql code")]
		public string XFqlCode;

		[JsonProperty ("X result count")]
		public int XCount;

		[JsonProperty ("Y fql code")]
		public string YFqlCode;

		[JsonProperty ("Y result count")]
		public int YCount;
	}
}
