/*
 * Tests for number-culture guessing and number parsing, numbers with unit words, PDF table
 * deserialisation, link settings kept in a string store, and usage logging. Each test class works
 * on its own. The number tests call static parsers. The table test deserialises XML with
 * XmlSerializer. The settings test backs XLinkSettings with an in-memory dictionary so the stored
 * text can be inspected. The usage tests point LogsDir, under the current user's registry key, at
 * a fresh temporary folder for each test and remove both afterwards.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using BelreVo.SDM.Lib.Models;
using DMUtilities.SDM;
using Microsoft.Win32;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using Xunit;

namespace SDMUtilities.Tests
{
    public class NumberFormatTests
    {
        /// <summary>
        /// Reduces the guessed cultures to their names, such as "en-US", so whole arrays can be
        /// compared; Assert.Equal compares arrays element by element in order.
        /// </summary>
        private static string[] Names(IEnumerable<CultureInfo> cultures) => cultures.Select(c => c.Name).ToArray();

        [Fact]
        public void TheCultureIsGuessedFromAllTheNumbers_AndNumbersParseInIt()
        {
            // "7,890" alone could be Italian (7.89) or Indian; with "12,345,678.9" only the US format fits both.
            Assert.Equal(new[] { "en-US" }, Names(NumberFormatParser.GuessPossibleCultures(new[] { "12,345,678.9", "7,890", "text" })));
            // A comma after dot-grouped thousands marks the decimal part, so the Italian format
            // must be among the guesses and the US format, where a comma groups thousands, must
            // not.
            Assert.Contains("it-IT", Names(NumberFormatParser.GuessPossibleCultures("1.234,56")));
            Assert.DoesNotContain("en-US", Names(NumberFormatParser.GuessPossibleCultures("1.234,56")));
            // Parentheses are read as a negative sign: "(1.234,5)" with Italian separators gives
            // 1234.5, negated to -1234.5.
            Assert.True(NumberFormatParser.TryParseUsingCulture("(1.234,5)", CultureInfo.GetCultureInfo("it-IT"), out double negative));
            Assert.Equal(-1234.5, negative);
            Assert.False(NumberFormatParser.IsPossibleNumber("12a"));
        }

        /// <summary>
        /// Each row gives the text, the number before the unit word and the unit's multiplier;
        /// DisplayValue must be their product, so "$2.5 million" gives 2.5 × 1000000 = 2500000.
        /// </summary>
        [Theory]
        [InlineData("$2.5 million", 2.5, 1000000)]
        [InlineData("3 thousand", 3, 1000)]
        public void ANumberWithAUnitIsReadWithItsFactor(string text, double value, int factor)
        {
            Assert.True(NumberWithUnit.TryParse(text, out var number));
            Assert.Equal(value, number.Value);
            Assert.Equal(factor, number.Factor);
            Assert.Equal(value * factor, number.DisplayValue);
            // A bare number with no unit word is refused, whatever the row.
            Assert.False(NumberWithUnit.TryParse("2.5", out _));
        }
    }

    public class PdfTableTests
    {
        [Fact]
        public void ATablesColumnCountIncludesItsLastRow()
        {
            // The first row has one cell and the last has two, so a column count of 2 shows the
            // last row is counted and not only the first.
            const string xml = "<PdfTable><Location><Page>1</Page></Location><TR><TD><Value>Sales</Value></TD></TR>"
                + "<TR><TD><Value>2023</Value></TD><TD><Value>2024</Value></TD></TR></PdfTable>";
            // Deserialize returns object, hence the cast; a root element other than PdfTable makes
            // XmlSerializer throw here instead of failing an assertion.
            var table = (PdfTable)new XmlSerializer(typeof(PdfTable)).Deserialize(new StringReader(xml));

            Assert.Equal(2, table.RowCount);
            Assert.Equal(2, table.Columncount);
        }
    }

    public class LinkSettingsTests
    {
        /// <summary>
        /// Keeps settings in a dictionary so the test can read the raw text written and plant
        /// values directly; a missing key returns the caller's default, which lets each setting
        /// fall back to its own.
        /// </summary>
        private class Storage : IStringSettingsStorage
        {
            public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
            public string GetSetting(string key, string defaultValue = "") => Values.TryGetValue(key, out var value) ? value : defaultValue;
            public void SetSetting(string key, string value) => Values[key] = value;
        }

        [Fact]
        public void SettingsReadTheirDefaultsUntilSet_AndAreStoredAsInvariantText()
        {
            var storage = new Storage();
            var settings = new XLinkSettings(storage);

            // Nothing is stored yet, so these reads show the built-in defaults.
            Assert.True(settings.ExportNegative);
            Assert.False(settings.LinkTableText);
            Assert.True(settings.ShouldAdvanceCursor);

            settings.ExportNegative = false;
            settings.ShouldAlwaysReplaceCellContent = true;
            // Text that is not a boolean is written behind the settings' back; reading it below
            // must give false rather than throw.
            storage.Values["LinkTableText"] = "not a flag";

            Assert.Equal("False", storage.Values["ExportNegative"]);
            // Stored keys need not match property names: ShouldAlwaysReplaceCellContent is written
            // under ReplaceTargetOnExport, and values are kept as the invariant texts "True" and
            // "False".
            Assert.Equal("True", storage.Values["ReplaceTargetOnExport"]);
            Assert.False(settings.ExportNegative);
            Assert.True(settings.ShouldAlwaysReplaceCellContent);
            Assert.False(settings.LinkTableText);
        }
    }

    public class UsageTests : IDisposable
    {
        private const string FileLocations = @"Software\BelreVo\FileLocations";
        /// <summary>
        /// A new name per instance; xUnit builds a new instance for each test, so log lines from
        /// other runs cannot reach the assertions.
        /// </summary>
        private readonly string _logs = Path.Combine(Path.GetTempPath(), "sdm-logs-" + Guid.NewGuid().ToString("N"));

        public UsageTests()
        {
            // CreateSubKey opens the key when it already exists, so setup works on first and later
            // runs alike, replacing any LogsDir already there.
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.SetValue("LogsDir", _logs);
        }

        public void Dispose()
        {
            // DeleteValue with false does not throw when the value is already gone, and the folder
            // is removed recursively only if logging created it.
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.DeleteValue("LogsDir", false);
            if (Directory.Exists(_logs))
                Directory.Delete(_logs, true);
        }

        [Fact]
        public void AnEventIsLoggedAsSdmUsageAndAsACoiEvent_UnlessItsSourceSaysNot()
        {
            // One event is logged through the enum overload with a calling application id, the
            // other by name with a source that says not to log it.
            UsageLogger.Log(SdmUsageEvent.SendToExcel, "ExcelLink");
            UsageLogger.Log("TableSearch", SdmUsageSource.DoNotLog);

            // The single logged event appears as Event, CallingAppId and ActionID entries in the
            // usage log, while the DoNotLog event leaves no trace there.
            var usage = File.ReadAllText(Path.Combine(_logs, "AtlasUsage.log"));
            Assert.Contains("Event=SendToExcel", usage);
            Assert.Contains("CallingAppId=ExcelLink", usage);
            Assert.Contains("ActionID=SendToExcel", usage);
            Assert.DoesNotContain("TableSearch", usage);
        }
    }
}
