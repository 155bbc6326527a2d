/*
 * Tests the snapshot service and the real-time fetcher's subscription limit with a user signed in.
 * Snapshot requests ask for LAST_1 and PREV_CLOSE for each ticker and read the fields back per
 * ticker from one response. The subscription tests give RTDataFetcher a feed that records each
 * live request's key and option by tag and removes it on Cancel, so a test can read a ticker's
 * current option.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.SnapshotService;
using Xunit;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Tests
{
    [Collection("Sign-in")]
    public class SnapshotTests : IDisposable
    {
        public SnapshotTests()
        {
            StandInSignIn.SignIn("chartuser", "serial1");
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        private static SnapshotServiceResponse Request(params string[] tickers)
        {
            // The field-info wrapper is built from an empty string and shared by every request in
            // the call.
            var fids = new FidsInfoServiceWrapper(string.Empty);
            // All tickers go into one RequestSnapshots call.
            var requests = tickers.Select(t => SnapshotServiceRequest.Create(t, new[] { "LAST_1", "PREV_CLOSE" }, fids));
            return new FdsSnapshotService(new DefaultLoggingService()).RequestSnapshots(new HashSet<SnapshotServiceRequest>(requests));
        }

        [Fact]
        public void SnapshotCarriesTheLastTradeWithItsTimeAndTheClose()
        {
            var response = Request("ACME-US", "NOBODY-US");

            Assert.True(response.IsSuccessful);
            var acme = response.GetTickerResponse("ACME-US");
            // The response also carries LAST_TIME_1 and GMT_OFFSET, even though neither field was
            // requested.
            Assert.Equal("155520000", acme.GetFieldValueOrDefault("LAST_TIME_1"));
            Assert.Equal("-300", acme.GetFieldValueOrDefault("GMT_OFFSET"));
            Assert.Equal(new[] { "104.61", "106.25" }, new[] { acme.GetFieldValueOrDefault("LAST_1"), acme.GetFieldValueOrDefault("PREV_CLOSE") });
            // An unknown ticker still gets an entry, with NA.Val as its last price, and the
            // response stays successful.
            Assert.Equal(Utilities.NA.Val, response.GetTickerResponse("NOBODY-US").GetFieldValueOrDefault("LAST_1"));
        }

        [Fact]
        public void SnapshotIsRefusedWhenNobodyIsSignedIn()
        {
            // Signs out before the request; Dispose then signs out a second time.
            StandInSignIn.SignOut();

            Assert.False(Request("ACME-US").IsSuccessful);
        }
    }

    /// <summary>
    /// Subscriptions stream every tick up to the process's full-subscription limit and binned
    /// updates beyond it; the feed below records the option of each subscription.
    /// </summary>
    [Collection("Sign-in")]
    public class FullSubscriptionTests : IDisposable
    {
        private class RecordingFeed : IFdfWrapper
        {
            /// <summary>
            /// Only live subscriptions stay here: Request adds one under a new tag and Cancel
            /// removes it.
            /// </summary>
            public readonly Dictionary<int, KeyValuePair<string, string>> Live = new Dictionary<int, KeyValuePair<string, string>>();
            private int _tag;

            public event OnMessageEventHandler OnMessage;
            public bool Connect(bool asyncConnect = false) => true;
            public bool Disconnect(bool keepRegistration = false) => true;
            public bool IsConnected() => true;
            public bool WorkstationConnection() => true;
            public bool Cancel(int tag) => Live.Remove(tag);
            public bool LoadFieldMap() => true;
            public Task<IRT_Message> FlushMessages() => Task.FromResult<IRT_Message>(null);
            public void Dispose() { }

            public int Request(string key, bool snapshotOnly, string options, out bool isPending)
            {
                isPending = false;
                // Tags start at 1 and rise by one, which matches the tags 1 to 3 that Dispose
                // cancels.
                Live[++_tag] = new KeyValuePair<string, string>(key, options);
                return _tag;
            }

            /// <summary>
            /// Single fails if a ticker has no live entry or more than one, so a change of option
            /// must still leave one entry per ticker.
            /// </summary>
            public string OptionOf(string ticker) => Live.Values.Single(v => v.Key == ticker).Value;
        }

        private readonly RecordingFeed _feed = new RecordingFeed();
        private readonly RTDataFetcher _fetcher;

        public FullSubscriptionTests()
        {
            var logging = new DefaultLoggingService();
            _fetcher = new RTDataFetcher(_feed, new FdsSnapshotService(logging), new FidsInfoServiceWrapper(string.Empty), true);
        }

        public void Dispose()
        {
            // Restores the limit to 30 and cancels every tag that a test in this class can have
            // issued.
            _fetcher.SetSubscriptionLimit(30);
            foreach (var tag in new[] { 1, 2, 3 })
                _fetcher.CancelRequest(tag);
        }

        private void Subscribe(string ticker)
        {
            int tag;
            // AddRequest must accept the request; the callback ignores results because only the
            // feed's options are checked.
            Assert.True(_fetcher.AddRequest(new RTRequest(ticker, new HashSet<string> { "LAST_1" }), (result, done) => { }, out tag));
        }

        [Fact]
        public void SubscriptionsBeyondTheLimitAreBinnedAndAllGoBackToFullWhenTheLimitRises()
        {
            // Trace: with a limit of 1, one subscription gets "FS". A second one puts two over the
            // limit, and both are re-requested with "B". Raising the limit to 5 returns both to
            // "FS".
            _fetcher.SetSubscriptionLimit(1);
            Subscribe("ACME-US");
            Assert.Equal("FS", _feed.OptionOf("ACME-US"));

            Subscribe("GLOBEX-US");
            Assert.Equal("B", _feed.OptionOf("ACME-US"));
            Assert.Equal("B", _feed.OptionOf("GLOBEX-US"));

            _fetcher.SetSubscriptionLimit(5);
            Assert.Equal("FS", _feed.OptionOf("ACME-US"));
            Assert.Equal("FS", _feed.OptionOf("GLOBEX-US"));
        }
    }
}
