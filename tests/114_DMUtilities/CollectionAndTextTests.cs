/*
 * Tests several DMUtilities helpers: CompatibleCollection order after a removal, memberwise
 * sequence comparison and its debug assertion, typed values from XML nodes, case-insensitive
 * removal with an empty pattern, and filling a ListView from a jagged array. The assertion test
 * registers a TraceListener that records the messages of failed debug assertions, so those
 * failures can be checked as data.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using EvtaTra.Utilities.ExtensionMethods;
using Xunit;

namespace DMUtilities.Tests
{
    public class CollectionAndTextTests
    {
        [Fact]
        public void CompatibleCollection_EnumeratesInTheOrderItsPositionsGiveAfterARemoval()
        {
            object a = "A", b = "B", c = "C", d = "D", first = 1;
            var collection = new CompatibleCollection();
            collection.Add(ref a);
            collection.Add(ref b);
            collection.Add(ref c);
            // Remove takes a 1-based position, so 1 drops "A". "D" is added afterwards, so the
            // enumeration gives B, C, D.
            collection.Remove(ref first);
            collection.Add(ref d);

            Assert.Equal(new object[] { "B", "C", "D" }, collection.Cast<object>());
        }

        /// <summary>
        /// A first sequence one item longer than the second is unequal, and the assertion reports it,
        /// as it reports items that differ after a null both sequences hold.
        /// </summary>
        [Fact]
        public void MemberwiseComparison_FindsSequencesThatDiffer()
        {
            Assert.False(new[] { 1, 2, 3 }.IsMemberwiseEqual(new[] { 1, 2 }));

            var failures = new FailureRecorder();
            // The listener is registered only around the two calls and removed in finally, so
            // later tests see no extra listener.
            Debug.Listeners.Add(failures);
            try
            {
                new[] { 1, 2, 3 }.AssertIsMemberwiseEqual(new[] { 1, 2 });
                // The shared leading null must not end the comparison early. The second items, 1
                // and 2, differ and must be reported.
                new object[] { null, 1 }.AssertIsMemberwiseEqual(new object[] { null, 2 });
            }
            finally
            {
                Debug.Listeners.Remove(failures);
            }
            Assert.Equal(new[] { "Enumerations differ in length", "Items differ" }, failures.Messages);
        }

        private sealed class FailureRecorder : TraceListener
        {
            public readonly List<string> Messages = new List<string>();
            /// <summary>
            /// Only the short message of each failure is kept. Write and WriteLine are emptied so
            /// ordinary trace output is not recorded.
            /// </summary>
            public override void Fail(string message, string detailMessage) => Messages.Add(message);
            public override void Write(string message) { }
            public override void WriteLine(string message) { }
        }

        [Fact]
        public void NodeTypedValue_ConvertsEachSingleTypeNameAndBase64()
        {
            // Builds a "v" element whose "dt" attribute, in namespace "dt", names the type that
            // NodeTypedValue converts the text to.
            XElement Typed(string type, string value) => new XElement("v", new XAttribute(XName.Get("dt", "dt"), type), value);

            Assert.Equal(42, Typed("i4", "42").NodeTypedValue());
            Assert.Equal(2.5, Typed("r8", "2.5").NodeTypedValue());
            // "i1" gives a signed byte, so the expected value must be an sbyte for the equality to
            // hold.
            Assert.Equal((sbyte)-3, Typed("i1", "-3").NodeTypedValue());
            // Base64 text comes back as a byte array, not as a string.
            Assert.Equal(new byte[] { 1, 2, 255 }, Typed("bin.base64", "AQL/").NodeTypedValue());
        }

        [Fact]
        public void RemoveAllIgnoringCase_WithAnEmptySubstringGivesTheTextBack()
        {
            // Runs on a task with a five-second wait, so the test fails instead of hanging if the
            // removal never finishes.
            var removal = Task.Run(() => "12 kg".RemoveAllIgnoringCase(""));

            Assert.True(removal.Wait(5000));
            Assert.Equal("12 kg", removal.Result);
        }

        [Fact]
        public void SetDataWith2DArray_ShowsRowsOfASingleCell()
        {
            var list = new System.Windows.Forms.ListView();

            // The second row holds two cells, yet only the first cell of each row becomes the item
            // text.
            list.SetDataWith2DArray(new[] { new object[] { "North" }, new object[] { "South", "12" } });

            Assert.Equal(new[] { "North", "South" }, list.Items.Cast<System.Windows.Forms.ListViewItem>().Select(i => i.Text));
        }
    }
}
