using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// The field values of one real-time message, read the same way whether they came from the
    /// feed, from the snapshot service or from the cache of earlier messages.
    /// </summary>
    public class RealTimeMessageAdapter : IEnumerable<KeyValuePair<FIDS, string>>
    {
        private readonly Dictionary<FIDS, string> _fields;

        /// <summary>
        /// Values from the snapshot service or the message cache count as a snapshot.
        /// </summary>
        public RealTimeMessageAdapter(IDictionary<FIDS, string> fields)
        {
            Contract.Requires(fields != null);

            _fields = new Dictionary<FIDS, string>(fields);
            IsSnapshotMessage = true;
        }

        /// <summary>
        /// A feed message is a snapshot when it is the initial image of its subscription.
        /// </summary>
        public RealTimeMessageAdapter(IRT_Message message)
        {
            Contract.Requires(message != null);

            _fields = new Dictionary<FIDS, string>();
            foreach (FIDS fid in Enum.GetValues(typeof(FIDS)).Cast<FIDS>().Distinct())
            {
                if (message.exists((int)fid))
                {
                    _fields[fid] = message.get((int)fid);
                }
            }
            IsSnapshotMessage = message.initial;
        }

        public bool IsSnapshotMessage { get; }

        /// <summary>
        /// A message carrying an unofficial (off-hour) last trade.
        /// </summary>
        public bool IsOffHourMessage => ContainsField(FIDS.LAST_UNOFF_1);

        public bool ContainsField(FIDS fid) => _fields.ContainsKey(fid);

        public bool TryGetFieldValue(FIDS fid, out string value) => _fields.TryGetValue(fid, out value);

        public IEnumerator<KeyValuePair<FIDS, string>> GetEnumerator() => _fields.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
