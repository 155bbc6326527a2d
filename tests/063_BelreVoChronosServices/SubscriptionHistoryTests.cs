/*
 * Writes a new SubscriptionHistory through DataContractSerializer and reads it back. It then adds
 * a subscription and two entries, and expects them to come back newest first.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using BelreVo.Chronos.Services.Sync;
using Xunit;

namespace BelreVo.Chronos.Services.Tests
{
    public class SubscriptionHistoryTests
    {
        [Fact]
        public void HistoryReadBackAsADataContract_TakesANewSubscriptionsEntriesNewestFirst()
        {
            var serializer = new DataContractSerializer(typeof(SubscriptionHistory));
            SubscriptionHistory history;
            using (var stream = new MemoryStream())
            {
                serializer.WriteObject(stream, new SubscriptionHistory());
                stream.Position = 0;
                // DataContractSerializer does not run constructors or field initializers, so this
                // checks that a history made by deserialization can still add subscriptions.
                history = (SubscriptionHistory)serializer.ReadObject(stream);
            }

            var entries = history.AddSubscription(7);
            entries.Add(new SubscriptionHistoryEntry { TimeStamp = new DateTime(2020, 1, 1), Comment = "first" });
            entries.Add(new SubscriptionHistoryEntry { TimeStamp = new DateTime(2020, 1, 2), Comment = "second" });

            // The entries were added oldest first but are expected newest first.
            Assert.Equal(new[] { "second", "first" }, System.Linq.Enumerable.Select(entries, e => e.Comment));
        }
    }
}
