/*
 * Tests active field parsing, the APW reference breakdown, the reference splitter and
 * culture-aware formatting of regional data. The static constructor connects the add-in to a new
 * PowerPoint application before it fills the reference manager, and the manager's four references
 * are then shared by every test in the class. Parse runs a field through DoTest and returns the
 * parser, whose properties hold the parsed parts.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using Xunit;

namespace BelreVo.TaskPane.Lib.Tests
{
    /// <summary>
    /// The references live in the process's reference manager (059's wrapper on the native one),
    /// which asks the director for the Office application: the add-in (018) is connected to
    /// PowerPoint, as Office connects it, for the whole class.
    /// </summary>
    public class FormulaParserTests
    {
        static FormulaParserTests()
        {
            var addin = new BelreVo.Interop.CoiAddin.OfficeAddinClass();
            Array custom = new object[0];
            addin.OnConnection(new Microsoft.Office.Interop.PowerPoint.Application(), Extensibility.ext_ConnectMode.ext_cm_Startup, addin, ref custom);
            var references = ReferenceManager.GetSingleton();
            references.AddReference("TICK", "GLOBEX-US");
            references.AddReference("TICKER", "ACME-US");
            references.AddReference("START", "-1Y");
            // ECHO's value names itself, which the echo case below uses.
            references.AddReference("ECHO", "$ECHO");
        }

        private static ActiveFieldFormulaParser Parse(string field)
        {
            var parser = new ActiveFieldFormulaParser();
            parser.DoTest(field, "101.55", 0, 0);
            return parser;
        }

        [Fact]
        public void AnActiveFieldGivesItsSymbolAndFormulaWithTheReferencesResolved()
        {
            var parser = Parse("$TICKER ^= p_price(<$START$>)");

            Assert.True(parser.IsValid);
            Assert.Equal(BaseFormulaParser.Context.ActiveField, parser.FormulaContext);
            Assert.Equal("ACME-US", parser.Symbol);
            Assert.Equal("P_PRICE(-1Y)", parser.FqlFormula);
            Assert.Equal(new[] { "TICKER=ACME-US", "START=-1Y" }, parser.ReferencesUsed.Select(r => r.Name + "=" + r.Value));

            // A value that holds its own reference is put in once.
            var echo = Task.Run(() => Parse("$TICKER ^= p_price(<$ECHO$>)"));
            Assert.True(echo.Wait(TimeSpan.FromSeconds(10)), "the field was still being parsed");
            Assert.Equal("P_PRICE($ECHO)", echo.Result.FqlFormula);
        }

        [Fact]
        public void FieldsTakeAFormatAndDropAZeroOrBlankMarkButNeedACaretFormula()
        {
            // The trailing Z stays in CustomFormat but leaves FqlFormula, while the FORMAT part
            // stays in the formula.
            var formatted = Parse("ACME-US^=P_VOLUME FORMAT:#,##0 Z");
            Assert.True(formatted.IsValid);
            Assert.Equal("#,##0 Z", formatted.CustomFormat);
            Assert.Equal("P_VOLUME FORMAT:#,##0", formatted.FqlFormula);

            // Without ^= there is no formula, ^% is not accepted in its place, and an empty field
            // is invalid too.
            Assert.False(Parse("ACME-US P_PRICE").IsValid);
            Assert.False(Parse("ACME-US^%P_PRICE").IsValid);
            Assert.False(Parse("").IsValid);
        }

        [Fact]
        public void ApwFormulasAreBrokenIntoTextAndReferences()
        {
            // The tokens alternate between text and reference names, and the <$ and $> markers
            // belong to neither; ResolvedFormula puts GLOBEX-US and -1Y from the manager in place
            // of TICK and START.
            var breakdown = new ApwReferenceFormulaBreakdown("=P_PRICE(<$TICK$>,<$START$>)+1");

            Assert.Equal(new[] { "=P_PRICE(", "TICK", ",", "START", ")+1" }, breakdown.ReferenceTokens.Select(t => t.Value));
            Assert.Equal(new[] { false, true, false, true, false }, breakdown.ReferenceTokens.Select(t => t.IsReference));
            Assert.Equal("=P_PRICE(GLOBEX-US,-1Y)+1", breakdown.ResolvedFormula);

            // A reference that is not closed stays text.
            Assert.Equal("=P_PRICE(<$TICK)", new ApwReferenceFormulaBreakdown("=P_PRICE(<$TICK)").ResolvedFormula);
        }

        /// <summary>
        /// Each row gives the text, the reference and the suffix expected; a space after the sign
        /// is dropped, so "A1- 5+B2" gives -5+B2.
        /// </summary>
        [Theory]
        [InlineData("IG.MKTCAP+ISSUE2.MKTCAP", "IG.MKTCAP", "+ISSUE2.MKTCAP")]
        [InlineData("A1- 5+B2", "A1", "-5+B2")]
        [InlineData("A1+ 2-B2", "A1", "+2-B2")]
        [InlineData("SHEET1!A1", "SHEET1!A1", "kept")]
        public void AReferenceEndsAtItsFirstSign(string text, string reference, string suffix)
        {
            // The suffix starts as "kept", so the row with no sign shows that
            // ParseReferenceAndSuffix leaves it untouched.
            string actualReference = null, actualSuffix = "kept";
            ReferenceSplitter.ParseReferenceAndSuffix(text, ref actualReference, ref actualSuffix);
            Assert.Equal(reference, actualReference);
            Assert.Equal(suffix, actualSuffix);
        }

        [Fact]
        public void RegionalDataIsShownInTheUsersCulture()
        {
            // The default thread culture is process-wide, so the earlier one is restored in
            // finally.
            var previous = CultureInfo.DefaultThreadCurrentCulture;
            var german = new CultureInfo("de-DE");
            try
            {
                CultureInfo.DefaultThreadCurrentCulture = german;

                // Each expectation is built with the German culture rather than written out: 12.5%
                // is expected as 0.125 in P format, and a bracketed amount stays bracketed around
                // the culture's currency text.
                Assert.Equal(1234.5.ToString("n", german), RegionalSettings.FormatRegionalData("1234.5"));
                Assert.Equal(0.125.ToString("P", german), RegionalSettings.FormatRegionalData("12.5%"));
                Assert.Equal("(" + 5.0.ToString("C", german) + ")", RegionalSettings.FormatRegionalData("($5)"));
                // With PreserveCurrencySymbol the result keeps the culture's currency layout but
                // shows the $ of the input.
                Assert.Equal(5.0.ToString("C", german).Replace(german.NumberFormat.CurrencySymbol, "$"),
                             RegionalSettings.FormatRegionalData("$5", RegionalSettingsOptions.PreserveCurrencySymbol));
                Assert.Equal(new System.DateTime(2023, 1, 2).ToString("d", german), RegionalSettings.FormatRegionalData("2023-01-02"));
                // Text that is no number, percent, amount or date comes back unchanged.
                Assert.Equal("ACME-US", RegionalSettings.FormatRegionalData("ACME-US"));
            }
            finally
            {
                CultureInfo.DefaultThreadCurrentCulture = previous;
            }
        }
    }
}
