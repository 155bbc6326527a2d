/*
 * Carries the outcome of one real-time request as a map from field id to the sequence of values
 * received for that field, plus an error flag and a snapshot flag. Values are stored by field name
 * through SetResult and read back by name, either raw or converted to a typed form. The OrDefault
 * readers return an empty sequence when the result is an error or holds no data, while the strict
 * readers go straight to the dictionary.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
#endregion

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    ///     Contains RT request result.
    /// </summary>
    public class RTResult
    {
        private readonly Dictionary<FIDS, IEnumerable<ResultData>> _dataResults;

        public readonly bool Error;

        private readonly bool _containsSnapshotMessageResults;

        public bool ContainsSnapshotMessageResults => _containsSnapshotMessageResults;

        #region public methods

        internal RTResult(Dictionary<FIDS, IEnumerable<ResultData>> result, bool error = false,
            bool containsSnapshotMessageResults = false)
        {
            _dataResults = result;
            Error = error;
            _containsSnapshotMessageResults = containsSnapshotMessageResults;
        }

        /// <summary>
        ///     Create error result.
        /// </summary>
        internal RTResult() : this(new Dictionary<FIDS, IEnumerable<ResultData>>()
        {
        }, true)
        {
        }

        /// <summary>
        ///     Set result with field and data.
        /// </summary>
        /// <param name="field">field name</param>
        /// <param name="data">data</param>
        internal void SetResult(string field, IEnumerable<ResultData> data)
        {
            var fid = Fetcher_Globals.GetFidFromField(field);
            _dataResults[fid] = data;
        }

        /// <summary>
        ///     Get results of a field.
        /// </summary>
        /// <param name="field">field name</param>
        /// <returns>results of the field</returns>
        public IEnumerable<ResultData> GetResultsOf(string field)
        {
            // LAST_DATE_TIME_1 has no entry of its own here and is served from the LAST_TIME_1
            // entry.
            if (field == "LAST_DATE_TIME_1")
            {
                return _dataResults[FIDS.LAST_TIME_1];
            }

            // An unknown field name throws ArgumentException, and a known name with no stored
            // entry throws KeyNotFoundException from the dictionary indexer.
            if (!FidsInfoServiceWrapper.TryGetFid(field, out var fid))
            {
                throw new ArgumentException(field);
            }

            return _dataResults[fid];
        }

        public IEnumerable<ResultData<T>> GetResultsOf<T>(string field)
            => GetResultsOf(field).Select(d => ResultData<T>.Create(d.ValueAs<T>(), d.CreatedNewBin, d.IsOffHours));

        public IEnumerable<ResultData<T>> GetResultOrDefault<T>(string field)
            => Error || !Any() ? Enumerable.Empty<ResultData<T>>() : GetResultsOf<T>(field);

        public IEnumerable<ResultData> GetResultOrDefault(string field)
            => Error || !Any() ? Enumerable.Empty<ResultData>() : GetResultsOf(field);

        /// <summary>
        /// Only the first entry in enumeration order is checked, so a result whose first field
        /// holds an empty sequence counts as empty even if later fields hold data.
        /// </summary>
        public bool Any() => _dataResults.Any() && _dataResults.First().Value.Any();
        #endregion
    }
}
