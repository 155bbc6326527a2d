/*
 * Serializes a Portfolio through the serializer that SerializerFactory.GetSerializer hands out and
 * reads it back through a second call for the same type. The test checks the round-tripped values
 * and that the factory returns one instance per type: the same object for Portfolio every time,
 * and a different one for string[].
 */
using System.IO;
using BelreVo.Platform.Xml;
using Xunit;

namespace BelreVo.Platform.Xml.Tests
{
    /// <summary>
    /// Public read-write properties of three kinds, a string, a string array and a double, so the
    /// round trip covers each of them.
    /// </summary>
    public class Portfolio
    {
        public string Name { get; set; }
        public string[] Tickers { get; set; }
        public double Weight { get; set; }
    }

    public class SerializerFactoryTests
    {
        [Fact]
        public void GetSerializer_RoundTripsAnObjectAndHandsOutOneSerializerPerType()
        {
            var serializer = SerializerFactory.GetSerializer(typeof(Portfolio));
            var writer = new StringWriter();
            serializer.Serialize(writer, new Portfolio { Name = "Growth", Tickers = new[] { "AAA", "BBB" }, Weight = 0.25 });

            var back = (Portfolio)SerializerFactory.GetSerializer(typeof(Portfolio)).Deserialize(new StringReader(writer.ToString()));

            Assert.Equal("Growth", back.Name);
            Assert.Equal(new[] { "AAA", "BBB" }, back.Tickers);
            Assert.Equal(0.25, back.Weight);
            // The same serializer instance comes back on every call for Portfolio, so the factory
            // reuses one per type instead of building a new one.
            Assert.Same(serializer, SerializerFactory.GetSerializer(typeof(Portfolio)));
            Assert.NotSame(serializer, SerializerFactory.GetSerializer(typeof(string[])));
        }
    }
}
