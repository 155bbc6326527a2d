/*
 * Stores the fx rate series as a linked list of time/rate pairs in ascending time order, guarded
 * by one lock because the real-time callback can append while conversion reads. The list can be
 * replaced wholesale from time-sales data, extended at the end with newer real-time points,
 * extended at the front with backfilled earlier points, and trimmed from the front. Readers get a
 * copy of the list.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    using Utilities;

    internal class FxRateResponse
    {
        private readonly object _rateLock;
        private LinkedList<DateTimeFieldDataPair> _fxRates;

        public FxRateResponse()
        {
            _rateLock = new object();
            _fxRates = new LinkedList<DateTimeFieldDataPair>();
        }

        public void SetFxRateData(IEnumerable<DateTimeFieldDataPair> data)
        {
            Contract.Requires(data != null);

            lock (_rateLock)
            {
                // Replaces all earlier rates, including real-time ones already appended, keeping
                // input order and only pairs that pass the NA checks on date and value.
                _fxRates = new LinkedList<DateTimeFieldDataPair>();

                foreach (DateTimeFieldDataPair element in data)
                {
                    if (element.DateTime.Value != NA.Val && (object)element.FieldData.Value != NA.Val)
                    {
                        _fxRates.AddLast(element);
                    }
                }
            }
        }

        public void AppendRealTimeDataToTheEnd(IEnumerable<DateTimeFieldDataPair> data)
        {
            Contract.Requires(data != null);

            lock (_rateLock)
            {
                var lastDateTime = (DateTime) NA.Val;
                if (_fxRates.Any())
                {
                    lastDateTime = _fxRates.Last.Value.DateTime.Value;
                }

                foreach (DateTimeFieldDataPair dataElement in data)
                {
                    var dt = dataElement.DateTime.Value;
                    if (dt == NA.Val)
                    {
                        continue;
                    }

                    // Later times are appended, an equal time replaces the last entry, and earlier
                    // times are dropped. With a last entry at 10:05, incoming 10:05, 10:06 and
                    // 10:04 leave a new 10:05 followed by 10:06.
                    if (dt > lastDateTime)
                    {
                        _fxRates.AddLast(dataElement);
                        lastDateTime = dt;
                    }
                    else if (dt == lastDateTime)
                    {
                        _fxRates.RemoveLast();
                        _fxRates.AddLast(dataElement);
                    }
                }
            }
        }

        public void MergeAdditionalFxRateDataToBeginning(IEnumerable<DateTimeFieldDataPair> data)
        {
            Contract.Requires(data != null);

            lock (_rateLock)
            {
                var firstDateTime = DateTime.MaxValue;
                if (_fxRates.Any())
                {
                    firstDateTime = _fxRates.First.Value.DateTime.Value;
                }

                // Walking the input backwards and prepending each point earlier than the original
                // first entry keeps ascending order when the input is ascending. With a first
                // entry at 10:10, input 10:00, 10:05 and 10:12 gives 10:00, 10:05, 10:10. The
                // bound is not updated inside the loop.
                foreach (DateTimeFieldDataPair dataElement in data.Reverse())
                {
                    var dt = dataElement.DateTime.Value;
                    if (dt == NA.Val)
                    {
                        continue;
                    }

                    if (dt < firstDateTime)
                    {
                        _fxRates.AddFirst(dataElement);
                    }
                }
            }
        }

        public LinkedList<DateTimeFieldDataPair> GetFxRateData()
        {
            LinkedList<DateTimeFieldDataPair> fxRateData;
            lock (_rateLock)
            {
                // The copy is made under the lock, so callers can walk it while appends continue.
                fxRateData = new LinkedList<DateTimeFieldDataPair>(_fxRates);
            }

            return fxRateData;
        }

        public void RemoveUnnecessaryData(DateTime lastDateTime)
        {
            Contract.Requires(lastDateTime != null);
            lock (_rateLock)
            {
                LinkedListNode<DateTimeFieldDataPair> node = _fxRates.First;
                // Removes the head while its successor is still earlier than lastDateTime, so the
                // rate in effect at that time survives. With 10:00, 10:05, 10:10 and a time of
                // 10:07, only 10:00 is removed. A single remaining entry is never removed.
                while (node != null)
                {
                    LinkedListNode<DateTimeFieldDataPair> temp = node.Next;
                    if (DateTime.Compare(node.Value.DateTime.Value, lastDateTime) > 0)
                    {
                        break;
                    }

                    if (temp == null)
                    {
                        break;
                    }
                    if (DateTime.Compare(temp.Value.DateTime.Value, lastDateTime) >= 0)
                    {
                        break;
                    }

                    node = temp;
                    _fxRates.RemoveFirst();
                }
            }
        }
    }
}
