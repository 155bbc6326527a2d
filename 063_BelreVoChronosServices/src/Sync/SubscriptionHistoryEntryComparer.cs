/*
 * Orders subscription history entries by TimeStamp, newest first, by negating the result of
 * DateTime.Compare.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Chronos.Services.Sync
{
    class SubscriptionHistoryEntryComparer : IComparer<SubscriptionHistoryEntry>
    {
        public int Compare(SubscriptionHistoryEntry lhs, SubscriptionHistoryEntry rhs)
        {
            return (DateTime.Compare(lhs.TimeStamp, rhs.TimeStamp) * -1);
        }
    }
}
