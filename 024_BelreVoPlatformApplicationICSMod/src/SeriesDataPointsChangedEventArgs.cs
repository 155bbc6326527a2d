/*
 * Immutable event data for a change to a series' data points: the operation, the series data
 * channel, the first affected index, the payloads, whether the series is required and a label.
 */
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model {
    public class SeriesDataPointsChangedEventArgs : ICS_ChartEventArgs {
        private readonly DataOperationType _dataOperation;
        public DataOperationType DataOperation { get { return _dataOperation; } }
        private readonly int _seriesChannelId;
        public int SeriesDataChannelId { get { return _seriesChannelId; } }
        private readonly int _firstAffectedIndex;
        public int FirstAffectedIndex { get { return _firstAffectedIndex; } }
        /// <summary>
        /// Held as an array but exposed only as IEnumerable, so callers cannot replace elements
        /// through the property.
        /// </summary>
        private readonly DataPayload[] _dataPayloads;
        public IEnumerable<DataPayload> DataPayloads { get { return _dataPayloads; } }
        private readonly bool _isRequired;
        public bool IsRequired { get { return _isRequired; } }
        private readonly string _label;
        public string Label { get { return _label; } }

        /// <summary>
        /// Payloads are copied with ToArray, so later changes to the source sequence do not affect
        /// the event, and the sequence is read only once; an empty sequence is accepted.
        /// </summary>
        public SeriesDataPointsChangedEventArgs(IEnumerable<DataPayload> dataPayloads,
                                                DataOperationType dataOperation,
                                                int seriesChannelId,
                                                int firstAffectedIndex,
                                                bool isRequired,
                                                string label) {
            Contract.Requires(dataPayloads != null);
            // Could have 0 payloads from:
            //      - Updating a Creating or Recalc task that failed
            //      - A failed request that we still want to perform Subscribe and update AlwaysRequired series
            _dataPayloads = dataPayloads.ToArray();
            _dataOperation = dataOperation;
            _seriesChannelId = seriesChannelId;
            _firstAffectedIndex = firstAffectedIndex;
            _isRequired = isRequired;
            _label = label;
        }
    }
}
