using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using JetBrains.Annotations;
// ReSharper disable MaximumChangedLinesPerFile

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Holds a realtime response
    /// </summary>
    public class IntradayResponse
    {
        /// <summary>
        /// Current RealTime request status
        /// </summary>
        [NotNull]
        public RealTimeRequestStatus RealTimeRequestStatus
        {
            get
            {
                return _realTimeRequestStatus;
            }
            set
            {
                Contract.Requires(value != null, "value != null");
                _realTimeRequestStatus = value;
            }
        }

        /// <summary>
        /// This initializer is always replaced by the copy made in the private constructor, so the
        /// field is never shared with a caller's dictionary.
        /// </summary>
        private readonly Dictionary<string, IEnumerable<ResultData>> _responseData = new Dictionary<string, IEnumerable<ResultData>>();
        private RealTimeRequestStatus _realTimeRequestStatus;

        internal IntradayResponse() : this(new Dictionary<string, IEnumerable<ResultData>>(), RealTimeRequestStatus.CreateNotSubscribedStatus())
        {
        }

        private IntradayResponse(IDictionary<string, IEnumerable<ResultData>> data, RealTimeRequestStatus realTimeRequestStatus)
        {
            Contract.Requires(data != null);
            Contract.Requires(realTimeRequestStatus != null);
            // Copies the dictionary so later SetResponse calls never write into the dictionary
            // passed to With.
            _responseData = new Dictionary<string, IEnumerable<ResultData>>(data);
            _realTimeRequestStatus = realTimeRequestStatus;
        }

        /// <summary>
        /// Return the real-time response for the given field. If <paramref name="field"/> was not requested,
        /// an empty enumerable will be returned
        /// </summary>
        [NotNull]
        public IEnumerable<ResultData> GetResult([NotNull] string field)
        {
            Contract.Requires(!string.IsNullOrEmpty(field));

            IEnumerable<ResultData> ret;
            // A field that was never set yields an empty sequence instead of null, so callers can
            // enumerate without checking.
            return _responseData.TryGetValue(field, out ret) ? ret : Enumerable.Empty<ResultData>();
        }

        /// <summary>
        /// Set the real-time response for <paramref name="field"/> to <paramref name="data"/>.
        /// </summary>
        internal void SetResponse([NotNull] string field, [NotNull] IEnumerable<ResultData> data)
        {
            Contract.Requires(!string.IsNullOrEmpty(field));
            Contract.Requires(data != null);
            // Replaces any earlier data for the field rather than appending to it.
            _responseData[field] = data;
        }

        /// <summary>
        /// Add <paramref name="res"/> to current response
        /// </summary>
        internal void SetResponse([NotNull] IntradayResponse res)
        {
            Contract.Requires(res != null);

            // Fields present only in this response are kept, and fields present in both take the
            // values from res.
            foreach (var pair in res._responseData)
            {
                SetResponse(pair.Key, pair.Value);
            }

            // The status always comes from res, even when res holds no field data.
            RealTimeRequestStatus = res.RealTimeRequestStatus;
        }

        /// <summary>
        /// Creates a new response with the data from the original and override the data and realTimeRequestStatus if it is not null
        /// </summary>
        [NotNull]
        internal IntradayResponse With([CanBeNull] IDictionary<string, IEnumerable<ResultData>> data = null, [CanBeNull] RealTimeRequestStatus realTimeRequestStatus = null)
        {
            // A null argument keeps the current value, so there is no way to clear the data or
            // status through this method.
            return new IntradayResponse(data ?? _responseData, realTimeRequestStatus ?? _realTimeRequestStatus);
        }
    }
}
