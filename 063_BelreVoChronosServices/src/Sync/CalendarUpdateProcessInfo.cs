/*
 * Holds data about calendar subscription update runs: a progress record per subscription, event
 * argument types for the start and end of an update, and a data-contract history that keeps each
 * subscription's entries in a sorted set. History sets are ordered and deduplicated by
 * SubscriptionHistoryEntryComparer, so two entries it ranks equal count as one.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BelreVo.Chronos.Services.Sync
{
    public class CalendarUpdateProcessInfo
    {
        public int SubscriptionId { get; set; }
        public DateTime StartTime { get; set; }
        public DateTime LastUpdateTime { get; set; }
        public CalendarUpdateProcessOperation Operation { get; set; }
        public CalendarUpdateProcessStage Stage { get; set; }
        public SyncServiceDisplayMode DisplayMode { get; set; }
        public Tuple<int, int> StageProgress { get; set; }

        public CalendarUpdateProcessInfo(int subscriptionId)
        {
            SubscriptionId = subscriptionId;
        }

        /// <summary>
        /// Copies the values of another record; StageProgress ends up as the same Tuple instance,
        /// whose items are read-only.
        /// </summary>
        public CalendarUpdateProcessInfo(CalendarUpdateProcessInfo rhs)
        {
            SubscriptionId = rhs.SubscriptionId;
            StartTime = rhs.StartTime;
            LastUpdateTime = rhs.LastUpdateTime;
            Operation = rhs.Operation;
            Stage = rhs.Stage;
            StageProgress = rhs.StageProgress;
        }
    }

    public class SubscriptionUpdateStartArgs : EventArgs
    {
        public DateTime ProcessStartTime { get; private set; }
        public int SubscriptionId { get; private set; }
        public CalendarUpdateProcessOperation Operation { get; private set; }

        public SubscriptionUpdateStartArgs(DateTime processStartTime, int subscriptionId, CalendarUpdateProcessOperation operation)
        {
            ProcessStartTime = processStartTime;
            SubscriptionId = subscriptionId;
            Operation = operation;
        }
    }

    public class SubscriptionUpdateCompleteArgs : EventArgs
    {
        public DateTime ProcessStartTime { get; private set; }
        public int SubscriptionId { get; private set; }
        public Tuple<bool, int, int> SuccessRecord { get; private set; }

        public SubscriptionUpdateCompleteArgs(DateTime processStartTime, int subscriptionId, Tuple<bool, int, int> successRecord)
        {
            ProcessStartTime = processStartTime;
            SubscriptionId = subscriptionId;
            SuccessRecord = successRecord;
        }
    }

    [DataContract]
    public class SubscriptionHistoryEntry
    {
        [DataMember]
        public CalendarUpdateProcessOperation Operation { get; set; }
        [DataMember]
        public DateTime TimeStamp { get; set; }
        [DataMember]
        public string Comment { get; set; }
        [DataMember]
        public CalendarUpdateProcessStage Stage { get; set; }
    }

    [DataContract]
    public class SubscriptionHistory
    {
        /// <summary>
        /// One static comparer serves every sorted set this class builds, so all subscriptions
        /// order their entries the same way.
        /// </summary>
        private static readonly IComparer<SubscriptionHistoryEntry> _historyEntryComparer = new SubscriptionHistoryEntryComparer();

        [DataMember]
        public IDictionary<int, ISet<SubscriptionHistoryEntry>> Entries { get; private set; }

        public SubscriptionHistory()
        {
            Entries = new Dictionary<int, ISet<SubscriptionHistoryEntry>>();
        }

        /// <summary>
        /// Throws ArgumentException if the id already has a set. Initial entries are copied into a
        /// new sorted set, so later changes to the caller's set do not reach the history, and
        /// entries the comparer ranks equal collapse into one. The stored set itself is returned,
        /// so entries the caller adds to it go straight into the history.
        /// </summary>
        public ISet<SubscriptionHistoryEntry> AddSubscription(int subscriptionId, ISet<SubscriptionHistoryEntry> initialEntries = null)
        {
            if (Entries.ContainsKey(subscriptionId))
            {
                throw new ArgumentException("Subscription Id already present in history");
            }
            ISet<SubscriptionHistoryEntry> entries;
            if (initialEntries != null)
            {
                entries = new SortedSet<SubscriptionHistoryEntry>(initialEntries, _historyEntryComparer);
            }
            else
            {
                entries = new SortedSet<SubscriptionHistoryEntry>(_historyEntryComparer);
            }

            Entries.Add(subscriptionId, entries);

            return entries;
        }
    }
    
}
