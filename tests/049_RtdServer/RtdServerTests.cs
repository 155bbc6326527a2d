/*
 * Tests the real-time data server's core together with its helpers. Topic values arrive through
 * the TopicUpdated event once the feed is connected. Unknown formula codes are refused, the update
 * list folds pending updates into one notification, and the code map is read from XML by version.
 * The FQL pipe helper keeps answering after a failed batch, and spaces are stripped from EC
 * formulas. The last class works through Excel and the add-in to show that an RTD cell gives an
 * error without the licence. Parallel test runs are disabled for the assembly, so the tests that
 * share the signed-in session run one at a time.
 */
using System;
using System.Linq;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.CoiAddin;
using Extensibility;
using RtdServer.DataFeed;
using RtdServer.Fql;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RtdServer.Tests
{
    /// <summary>
    /// FDSLIVE's RTD server. Excel starts it only for a user with the Fdslive licence, which the
    /// licence service stand-in never grants: the tests past ServerStart drive the server's core
    /// (RtdServer) as ServerStart makes it, on the stand-in real-time feed.
    /// </summary>
    public class RtdServerTests : IDisposable
    {
        public RtdServerTests()
        {
            // Each test signs in first and Dispose signs out, so the session never outlives a
            // test.
            StandInSignIn.SignIn("jdoe", "123456");
        }

        public void Dispose() => StandInSignIn.SignOut();

        [Fact]
        public void ARealTimeValueReachesItsTopicFromTheDataFeed()
        {
            using (var updated = new ManualResetEventSlim())
            using (var server = new global::RtdServer.RtdServer(new PipeFqlHelper(10, 10), new DataFeedHelper()))
            {
                ITopicValue value = null;
                // The handler keeps the last value and releases the waiting test thread. The feed
                // delivers on another thread.
                server.TopicUpdated += (sender, args) => { value = args.Value; updated.Set(); };
                // The feed is connected before the topic is created, so the topic can receive the
                // feed's update.
                server.ConnectToDatafeed();

                // CreateTopic returns at once with no data yet; the real value comes later through
                // TopicUpdated.
                Assert.False(server.CreateTopic(7, "ACME-US", "RTP_VOLUME").HasData);
                // Wait returns false after 10 seconds without an update, which fails the test with
                // the given message.
                Assert.True(updated.Wait(10000), "no update from the feed");
                Assert.True(value.HasData);
                Assert.Equal(151200, value.Data);
            }
        }

        [Fact]
        public void AFormulaTheFieldMapDoesNotKnowIsRefused()
        {
            using (var server = new global::RtdServer.RtdServer(new PipeFqlHelper(10, 10), new DataFeedHelper()))
            {
                // An unknown code throws at creation time instead of giving a topic that never
                // updates.
                Assert.Throws<ArgumentException>(() => server.CreateTopic(1, "ACME-US", "NO_SUCH_CODE"));
            }
        }
    }

    public class UpdateListTests
    {
        [Fact]
        public void OnlyTheFirstPendingUpdateNotifiesExcelAndRefreshDataTakesThemAll()
        {
            var list = new UpdateList();
            // The list is empty, so this add is the first pending update, the one that should
            // notify Excel. Every later add reports LaterUpdate.
            Assert.Equal(UpdateList.AddTopicResult.FirstUpdate, list.AddTopic(1, new TopicValue<object>(TopicErrorType.WaitingForData)));
            Assert.Equal(UpdateList.AddTopicResult.LaterUpdate, list.AddTopic(2, new TopicValue<object>(TopicErrorType.WaitingForData)));

            // GetUpdates maps each value with the given function and returns a two-dimensional
            // array with one entry per topic along its second dimension. Here that is 2. It also
            // empties the list, so the next add counts as a first update again.
            var updates = list.GetUpdates(value => "-");
            Assert.Equal(2, updates.GetLength(1));
            Assert.Equal(0, list.Count());
            Assert.Equal(UpdateList.AddTopicResult.FirstUpdate, list.AddTopic(1, new TopicValue<object>(TopicErrorType.WaitingForData)));
        }
    }

    public class DynamicCodesTests
    {
        [Fact]
        public void OnlineCodesOfThisVersionAreReadAndNewerOnesAndIncompleteOnesLeftOut()
        {
            // Only codes from the version "0.0" map are read, and the 99.0 map is skipped.
            // RTP_NO_TYPE has no type attribute and is dropped, so exactly one code remains.
            var codes = DynamicCodes.GetCodesFromXml(
                "<Codes><CodeMap version=\"0.0\">" +
                "<Code name=\"RTP_CUM_VOL\" datafeed_id=\"601\" type=\"Integer\" extraArgs=\"false\" />" +
                "<Code name=\"RTP_NO_TYPE\" datafeed_id=\"601\" extraArgs=\"false\" />" +
                "</CodeMap><CodeMap version=\"99.0\">" +
                "<Code name=\"RTP_LATER\" fql=\"P_PRICE(0)\" type=\"SimpleFql\" extraArgs=\"false\" />" +
                "</CodeMap></Codes>").ToList();

            var code = Assert.Single(codes);
            Assert.Equal("RTP_CUM_VOL", code.Item1);
            Assert.Equal(Constants.FieldDataType.Integer, code.Item2.DataType);
            Assert.Equal(601, code.Item2.DataFeedId);
        }
    }

    public class PipeFqlTests
    {
        [Fact]
        public void AfterABatchFailsLaterRequestsAreStillAnswered()
        {
            using (var helper = new PipeFqlHelper(10, 1))
            using (var answered = new ManualResetEventSlim())
            {
                // The first formula is expected to make its batch fail, while the second should
                // still be answered.
                var failing = new FqlSubscription("ACME-US", "P_PRICE(LAST,0,D)", helper);
                var later = new FqlSubscription("ACME-US", "P_PRICE()", helper);
                later.Update += (sender, args) => answered.Set();

                // Both refreshes are issued back to back, so the later request is made while the
                // failing batch is still pending or just done.
                failing.Refresh();
                later.Refresh();

                Assert.True(answered.Wait(10000), "the later request got no answer");
            }
        }
    }

    public class FormulaParserTests
    {
        [Fact]
        public void SpacesInAnEcFormulaAreDiscarded()
        {
            // The expected result has the trailing and inner spaces removed, leaving "EC_P" as the
            // head and "PRICE", "USD" as the remaining parts.
            var parsed = global::RtdServer.TopicFactory.FormulaParser.ParseFormula("EC_P_PRICE _USD ");

            Assert.Equal("EC_P", parsed.Item1);
            Assert.Equal(new[] { "PRICE", "USD" }, parsed.Item2);
        }
    }

    /// <summary>Excel's part: the server for =RTD("RtdServer.Rtd",,ticker,formula) in a session of the add-in.</summary>
    public class RtdTests : IDisposable
    {
        /// <summary>
        /// The add-in is connected in the constructor and disconnected in Dispose, so it lives for
        /// exactly one test.
        /// </summary>
        private readonly OfficeAddinClass _addin = new OfficeAddinClass();
        /// <summary>
        /// The empty custom array is passed by ref to both OnConnection and OnDisconnection.
        /// </summary>
        private Array _custom = new object[0];

        public RtdTests()
        {
            StandInSignIn.SignIn("belrevo1", "123456");
            // Connects as at startup, after sign-in, so the add-in starts with a session.
            _addin.OnConnection(new Excel.Application(), ext_ConnectMode.ext_cm_Startup, _addin, ref _custom);
        }

        public void Dispose()
        {
            _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
            StandInSignIn.SignOut();
        }

        [Fact]
        public void AnRtdCellIsNotAvailableWithoutTheFdsliveLicence()
        {
            var excel = new Excel.Application();
            excel.Workbooks.Add();
            var cell = ((Excel.Worksheet)excel.ActiveSheet).Range["A1"];

            // The second RTD argument is left empty, which in Excel means the server on the local
            // machine.
            cell.Formula = "=RTD(\"RtdServer.Rtd\",,\"ACME-US\",\"RTP_VOLUME\")";

            // An error cell's Value2 comes back as an ErrorWrapper, and the test expects exactly
            // this error code instead of a number.
            Assert.Equal(-2146826246, Assert.IsType<System.Runtime.InteropServices.ErrorWrapper>(cell.Value2).ErrorCode);
            // Quits the Excel instance this test opened, so it does not keep running after the
            // test.
            excel.Quit();
        }
    }
}
