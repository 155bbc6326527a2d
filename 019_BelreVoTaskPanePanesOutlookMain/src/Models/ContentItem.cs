/*
 * Holds one Outlook item's parsed content: a checksum and timestamp fixed at construction, the
 * handle type, a settable external key, and a new, initially empty EntityTextRangeMap that callers
 * fill afterwards. InstanceID joins timestamp and checksum into one identifying string. Empty
 * reports whether the map has recorded any candidate entities yet.
 */
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class ContentItem
    {
        private readonly string? _checkSum;
        private readonly string? _timeStamp;

        private readonly EntityTextRangeMap _entityToTextRangeMapping;
        private object? _externalKey;

        public string? CheckSum
        {
            get
            {
                return _checkSum;
            }
        }

        public string? TimeStamp
        {
            get
            {
                return _timeStamp;
            }
        }

        public EntityTextRangeMap EntityToTextRangeMapping
        {
            get
            {
                return _entityToTextRangeMapping;
            }
        }

        public OutlookHandleType HandleType { get; private set; }

        public object? ExternalKey
        {
            get
            {
                return _externalKey;
            }

            set
            {
                _externalKey = value;
            }
        }

        public string? InstanceID
        {
            get
            {
                if (_timeStamp == null && _checkSum == null)
                {
                    return null;
                }

                // Concatenation treats a null part as empty, so with only checksum "abc" the id is
                // "|abc"; null comes back only when both parts are null.
                return _timeStamp + "|" + _checkSum;
            }
        }

        public bool Empty
        {
            get
            {
                // Tests the candidate sets keyed by range text, so a new item counts as empty
                // until AddTextRangeWithEntities records at least one.
                return _entityToTextRangeMapping.PossibleEntities.Count == 0;
            }
        }

        public ContentItem(string? checkSum, string? timeStamp, OutlookHandleType handleType)
        {
            _checkSum = checkSum;
            _timeStamp = timeStamp;
            _entityToTextRangeMapping = new EntityTextRangeMap();
            HandleType = handleType;
        }
    }
}
