/*
 * Tests of the Outlook main pane's logic. They cover the parsing mode after the user's features
 * lower it, the features the signed-in user gets from the service, the mapping from evaluator
 * facts to context item properties, resetting the entity map, and splitting a mail into words and
 * proper nouns. Tests that touch the Office globals or settings run inside Sta.Run and copy their
 * result out, so the assertions run on the test thread.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
using Xunit;

namespace BelreVo.TaskPane.Panes.OutlookMain.Tests
{
    /// <summary>
    /// The Outlook main pane: how a mail's content is parsed (the mode the user set, lowered to the
    /// parsing the user's features permit) and what the context items' facts make of the selected
    /// item's properties.
    /// </summary>
    public class ContextTests
    {
        /// <summary>
        /// Creates an Outlook COM application, so it runs inside Sta.Run. The captured local starts
        /// at None, so a body that never assigns it makes the caller's assertions fail.
        /// </summary>
        private static ParsingModeType ActualMode(ParsingModeType setting, bool manualPermitted, bool autoPermitted)
        {
            var mode = ParsingModeType.None;
            Sta.Run(() =>
            {
                Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Outlook.ApplicationClass());
                OutlookSidebarSettings.ParsingMode.Value = setting;
                mode = new ParsingModeSetting(manualPermitted, autoPermitted).ActualMode;
            });
            return mode;
        }

        [Fact]
        public void TheParsingModeIsLoweredToWhatTheFeaturesPermit()
        {
            // Automatic stays Automatic only when auto parsing is permitted, drops to Manual when
            // only manual is, and becomes Disabled when neither is. Manual with only auto
            // permitted is also Disabled, so auto permission does not grant manual parsing.
            Assert.Equal(ParsingModeType.Automatic, ActualMode(ParsingModeType.Automatic, true, true));
            Assert.Equal(ParsingModeType.Manual, ActualMode(ParsingModeType.Automatic, true, false));
            Assert.Equal(ParsingModeType.Disabled, ActualMode(ParsingModeType.Automatic, false, false));
            Assert.Equal(ParsingModeType.Manual, ActualMode(ParsingModeType.Manual, true, false));
            Assert.Equal(ParsingModeType.Disabled, ActualMode(ParsingModeType.Manual, false, true));
        }

        [Fact]
        public void TheUsersFeaturesFromTheFormulaServicePermitParsing()
        {
            var mode = ParsingModeType.None;
            Sta.Run(() =>
            {
                StandInSignIn.SignIn("jdoe", "123456");
                // The service manager is reset so the controller starts from a fresh manager after
                // this sign-in.
                FuelService.ServiceManager.Reset();
                Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Outlook.ApplicationClass());
                OutlookSidebarSettings.ParsingMode.Value = ParsingModeType.Automatic;
                var controller = new OutlookMainController();
                var initialized = false;
                controller.Initialized += (sender, e) => initialized = true;

                // The answers come back on this thread's (Windows Forms) message loop.
                controller.InitializeAsync();
                // A blocking wait would stop this thread's message loop, where the answers arrive.
                // So the loop pumps messages with DoEvents for up to 10 seconds until Initialized
                // fires.
                var waited = System.Diagnostics.Stopwatch.StartNew();
                while (!initialized && waited.ElapsedMilliseconds < 10000)
                    System.Windows.Forms.Application.DoEvents();

                Assert.True(initialized);
                Assert.True(controller.IsInitialized);
                // The mode is derived from the features the service returned, with Automatic as
                // the stored setting.
                mode = ParsingModeSetting.Create(controller.AvailableFeatures).ActualMode;
            });
            Assert.Equal(ParsingModeType.Automatic, mode);
        }

        [Fact]
        public void TheContextFactsGiveTheSelectedItemsPropertiesMemberByMember()
        {
            var evaluator = new CipEvaluator(null);

            var properties = evaluator.SetPropertiesFromFacts(
                CipEvaluatorFact.ItemCanBeAnalysed | CipEvaluatorFact.ItemIsSubjectOfEditor | CipEvaluatorFact.MeetingCanBeAdded);

            // Each fact sets one property flag, even where the names differ: MeetingCanBeAdded
            // becomes CanAddResearchData. No facts give no properties.
            Assert.Equal(ContextItemProperties.CanBeAnalysed | ContextItemProperties.IsSubjectOfEditor | ContextItemProperties.CanAddResearchData, properties);
            Assert.Equal(ContextItemProperties.None, evaluator.SetPropertiesFromFacts(CipEvaluatorFact.None));
        }

        [Fact]
        public void AMapResetWithAnotherMailsResultListsOnlyThatMailsEntities()
        {
            var map = new EntityTextRangeMap();
            // The first mail's entities; Reset below must drop them.
            map.AddTextRangeWithEntities(new TextRange { Index = 0, Length = 4, Contents = "ACME" }, new HashSet<Entity> { new Entity("ACME-US", "ACME Corp", "equity") });

            var jones = new Entity("JONES-US", "Jones Inc", "equity");
            // Reset takes the ranges and the entities keyed by character index, plus the entity
            // sets keyed by text. Here "Jones" starts at index 6.
            map.Reset(new Dictionary<int, TextRange> { { 6, new TextRange { Index = 6, Length = 5, Contents = "Jones" } } },
                new Dictionary<int, Entity> { { 6, jones } },
                new Dictionary<string, ISet<Entity>> { { "Jones", new HashSet<Entity> { jones } } });

            // Only the new mail's entity is listed; the entity added before Reset is gone.
            Assert.Equal(new[] { "JONES-US" }, map.ListOfEntities.Select(entity => entity.Identity));
        }

        [Fact]
        public void AMailsTextIsSplitIntoWordsAndItsProperNounsFound()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            try
            {
                var words = WordSplitter.Process("Met Jane Smith of ACME Corp (London) today with J. R. Jones.");

                // Parentheses become null entries, and initials keep their period as separate
                // words such as "J." and "R.".
                Assert.Equal(new[] { "Met", "Jane", "Smith", "of", "ACME", "Corp", null, "London", null, "today", "with", "J.", "R.", "Jones" },
                    words.Entries.Select(word => word.Contents));

                var nouns = new EnglishNounIdentifier().Process(words);

                Assert.Equal(new[] { "Jane Smith", "ACME Corp", "London", "J. R. Jones" }, nouns.Select(noun => noun.Contents));
                // Index is a character offset: "Met " is 4 characters long, so "Jane Smith" starts
                // at 4.
                Assert.Equal(4, nouns[0].Index);
            }
            finally
            {
                // Signing out in finally keeps a failed assertion from leaving the user signed in
                // for later tests.
                StandInSignIn.SignOut();
            }
        }
    }
}
