/*
 * Tests that the CSV writer quotes a cell with a line break and that a null dictionary survives a
 * JSON round trip through the array converter. It checks how a UTC time is placed on a western
 * zone's local day. It also checks that a failing transform's exception reaches
 * EnsureInitializedAsync callers, both directly and through a nested transformed property.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using Newtonsoft.Json;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Core.Tests
{
    public class StorageAndTimeTests
    {
        private class Holder
        {
            /// <summary>
            /// The converter writes the dictionary as an array; the test checks that a null map
            /// reads back as null.
            /// </summary>
            [JsonConverter(typeof(DictionaryAsArrayConverter<string, string>))]
            public IDictionary<string, string> Map { get; set; }
        }

        [Fact]
        public void CsvCellWithLineBreakIsQuoted()
        {
            var writer = new CSVWriter();
            // Both cells end up on one line with the second one after a comma, so the second index
            // is the column.
            writer[0, 0] = "a\nb";
            writer[0, 1] = "c";

            Assert.Equal("\"a\nb\",c", writer.ToString());
        }

        [Fact]
        public void NullDictionaryRoundTripsAsNull()
        {
            var json = JsonConvert.SerializeObject(new Holder());

            Assert.Null(JsonConvert.DeserializeObject<Holder>(json).Map);
        }

        [Fact]
        public void FixedTimeMovesOntoTheLocalDayOfAWesternZone()
        {
            var zone = TimeZoneInfo.CreateCustomTimeZone("West", TimeSpan.FromHours(-5), "West", "West");
            var utc = new DateTime(2020, 1, 2, 1, 0, 0, DateTimeKind.Utc);

            // 01:00 UTC shifted by minus 5 hours falls at 20:00 on the previous local day. With
            // the flag set to true, the test expects the original time of day on that previous
            // day.
            Assert.Equal(new DateTime(2020, 1, 1, 1, 0, 0), utc.AdjustDateTimeForTimeZone(zone, true));
        }
    }

    public class FailedInitializationTests
    {
        private class Source : ObservableObject
        {
            public readonly ObservableProperty<int> Price;

            public Source() { Price = CreateProperty("Price", 10); }
        }

        private class Broken : ObservableObject
        {
            public readonly TransformedProperty<int, string> Label;

            public Broken(Source source)
            {
                // This transform always throws, so initialising Label has to fault.
                Label = TransformProperty<int, string>("Label", source, p => throw new InvalidOperationException("bad"), "Price");
            }
        }

        private class Holder : ObservableObject
        {
            public readonly TransformedProperty<int, Broken> Child;

            public Holder(Source source)
            {
                // Building the child value constructs a Broken, whose own transform throws. The
                // fault therefore starts one level down.
                Child = TransformProperty<int, Broken>("Child", source, p => new Broken(source), "Price");
            }
        }

        [Fact]
        public void FaultedInitializationReachesTheCallerAndItsDependents()
        {
            var source = new Source();
            foreach (var init in new[] { new Broken(source).Label.EnsureInitializedAsync(), new Holder(source).Child.EnsureInitializedAsync() })
            {
                // If the task does not fault within 5 seconds, Wait returns false and
                // Assert.Throws fails. A fault surfaces as an AggregateException.
                var e = Assert.Throws<AggregateException>(() => init.Wait(TimeSpan.FromSeconds(5)));
                // The inner exception is the original InvalidOperationException even in the nested
                // case, so the fault reaches the caller unchanged.
                Assert.IsType<InvalidOperationException>(e.InnerException);
            }
        }
    }
}
