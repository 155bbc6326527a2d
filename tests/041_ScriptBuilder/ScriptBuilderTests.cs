/*
 * Shares one WorkstationFixture across the "workstation" collection: it creates a temporary
 * folder, copies /bin/sleep into it under the workstation's process name, starts that copy, points
 * the BelreVoDir registry value at the folder and signs in, and Dispose undoes each step. The
 * tests drive ComponentLibraryOnline, InsertXmlParser, AdditionalDisplaysParser and
 * ApplicationViewModel, the last of which builds Lua scripts from components and tickers. Scripts
 * it runs are read from StandInWorkstation.Scripts under a lock. Tests that run a script cancel it
 * at the end so the view model does not stay running.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using BelreVo.Interop.BelreVoApp;
using BelreVo.Interop.BelreVoUserInfo;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using ScriptBuilder.ComponentLibrary;
using Xunit;

namespace ScriptBuilder.Tests
{
    /// <summary>
    /// The script builder on the stand-ins: the component library, insert menu and display list
    /// come from the resource service (signed in as jdoe); identifiers resolve through the
    /// identifier widget; the workstation that evaluates formulas and runs scripts is a process of
    /// that name started by the fixture (the workstation program is not rebuilt), and its script
    /// engine keeps the scripts handed to it.
    /// </summary>
    [CollectionDefinition("workstation", DisableParallelization = true)]
    public class WorkstationCollection : ICollectionFixture<WorkstationFixture>
    {
    }

    public class WorkstationFixture : IDisposable
    {
        /// <summary>
        /// A fresh folder name per fixture keeps runs apart; Dispose deletes it with everything in
        /// it.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "scriptbuilder-tests-" + Guid.NewGuid().ToString("N"));
        private readonly Process _workstation;

        public WorkstationFixture()
        {
            Directory.CreateDirectory(Folder);
            var program = Path.Combine(Folder, "fendemex32");
            // Copying sleep gives a live process with the expected name; the 600-second argument
            // keeps it alive through the tests, and Dispose kills it and waits for it to end.
            File.Copy("/bin/sleep", program);
            _workstation = Process.Start(new ProcessStartInfo(program, "600") { UseShellExecute = false });
            // The workstation's folder is read from this machine-wide registry value, so it must
            // point at the temporary folder.
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\BelreVo\File Locations", "BelreVoDir", Folder);
            StandInSignIn.SignIn("jdoe", "123456");
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
            _workstation.Kill();
            _workstation.WaitForExit();
            Directory.Delete(Folder, true);
        }
    }

    [Collection("workstation")]
    public class ScriptBuilderTests
    {
        private readonly WorkstationFixture _fixture;

        public ScriptBuilderTests(WorkstationFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void TheComponentLibraryListsValidComponentsWithTheirArguments()
        {
            // ToDictionary keys the components by name, so a duplicate name would throw here.
            var components = new ComponentLibraryOnline().GetComponents().ToDictionary(c => c.Name);

            Assert.Equal(new[] { "Script Builder 2", "Price Chart", "Company Snapshot", "News" }, components.Keys);
            Assert.Equal(ComponentTypes.CHART_APP, components["Price Chart"].Type);
            Assert.Equal(new[] { "SupportedScriptActions", "SupportedIDTypes", "HEIGHT", "WIDTH" }, components["Price Chart"].Properties.Keys);
            Assert.Equal("PRINT,PDF,SPREADSHEET", components["Price Chart"].Properties["SupportedScriptActions"]);
        }

        [Fact]
        public void InsertMenuEntriesArePathsOfTheirFolders()
        {
            // The XML value A&amp;&amp;B decodes to A&&B, which the parser shows as A&B; folder
            // names and the caption are joined with " > ".
            const string menu = "<Insert><Folder DisplayName=\"A&amp;&amp;B\"><Folder DisplayName=\"Risk\"><Item Caption=\"Beta\" Id=\"beta\" /></Folder></Folder><Item Caption=\"Top\" Id=\"top\" /></Insert>";
            var paths = new InsertXmlParser().Parse(new XmlTextReader(new StringReader(menu)));

            Assert.Equal("A&B > Risk > Beta", paths["beta"]);
            Assert.Equal("Top", paths["top"]);
        }

        [Fact]
        public void CommentsInTheMenusAreSkipped()
        {
            // Comment nodes between elements are passed over and do not end the folder.
            const string menu = "<Insert><Folder DisplayName=\"Risk\"><!-- betas --><Item Caption=\"Beta\" Id=\"beta\" /></Folder></Insert>";
            Assert.Equal("Risk > Beta", new InsertXmlParser().Parse(new XmlTextReader(new StringReader(menu)))["beta"]);

            const string displays = "<Displays><Menu><Item Type=\"Menu\" DisplayName=\"Company\"><!-- news --><Item Type=\"Component\" Id=\"News\" Caption=\"News\" /></Item></Menu></Displays>";
            // The delegate accepts every component, so no display is filtered out by its actions.
            var tree = new AdditionalDisplaysParser((id, action) => true).Parse(new XmlTextReader(new StringReader(displays)));
            Assert.Equal(new[] { "News" }, tree[0].Children[0].Children.Select(d => d.Label));
        }

        [Fact]
        public void AnUnknownComponentAddsNothingAndAFilterThatIsNoPatternMatchesNothing()
        {
            var application = new ApplicationViewModel();

            // An unknown display name adds no component.
            application.AddComponentCommand.Execute("No such display");
            // "Snapshot (" is not a valid pattern, and the filter then matches nothing instead of
            // throwing.
            application.AdditionalDisplaysFilterString = "Snapshot (";

            Assert.Empty(application.Components);
            Assert.Empty(application.AdditionalDisplays);
        }

        [Fact]
        public void UndoingATickerRemovalBringsItBackAndRedoRemovesItAgain()
        {
            var application = new ApplicationViewModel();
            // Input tickers resolve to their symbols, giving ACME-US then SP50 with no sorting.
            application.UpdateTickers(new List<string> { "ACME", "SP500" }, SortType.NONE);

            // The first ticker is removed; undo appends it at the end rather than restoring its
            // place, as the order checked below shows.
            application.RemoveTickerCommand.Execute(application.WidgetTickers[0]);
            application.UndoCommand.Execute(null);
            Assert.Equal(new[] { "SP50", "ACME-US" }, application.WidgetTickers.Select(t => t.Symbol));

            application.RedoCommand.Execute(null);
            Assert.Equal(new[] { "SP50" }, application.WidgetTickers.Select(t => t.Symbol));
        }

        [Fact]
        public void TheIdSortsAreLabelledWithTheOrderTheyGive()
        {
            var application = new ApplicationViewModel();
            // ID_ASC sorts by resolved symbol, so ACME-US comes first although SP500 was given
            // first.
            application.UpdateTickers(new List<string> { "SP500", "ACME" }, SortType.ID_ASC);

            Assert.Equal(new[] { "ACME-US", "SP50" }, application.WidgetTickers.Select(t => t.Symbol));
            Assert.Equal("SEC.ID > A to Z", typeof(SortType).GetField("ID_ASC").GetCustomAttribute<DescriptionAttribute>().Description);
            Assert.Equal("SEC.ID > Z to A", typeof(SortType).GetField("ID_DESC").GetCustomAttribute<DescriptionAttribute>().Description);
        }

        [Fact]
        public void NumbersNullsAndQuotesOfADefinitionBecomeLua()
        {
            var application = new ApplicationViewModel();
            application.AddComponentCommand.Execute("Price Chart");
            application.UpdateTickers(new List<string> { "ACME" }, SortType.NONE);
            // Trace: the levels array becomes a Lua table where null is written as {} and the
            // quoted string keeps its escaped quotes, and 1.23456789 keeps all its digits.
            application.Components[0].CompDef = JObject.Parse("{\"levels\":[0.25,null,\"say \\\"hi\\\"\"],\"scale\":1.23456789}");

            application.RunCommand.Execute(null);

            string script;
            // The scripts dictionary is locked while it is read, and the last value's Key holds
            // the newest script.
            lock (StandInWorkstation.Scripts)
                script = StandInWorkstation.Scripts.Values.Last().Key;
            Assert.Contains("levels={0.25,{},\"say \\\"hi\\\"\"},scale=1.23456789", script);
            // Cancelling stops the script so the next test starts with none running.
            application.CancelCommand.Execute(null);
        }

        [Fact]
        public void AScriptOfAComponentForEachTickerIsHandedToTheScriptEngine()
        {
            var application = new ApplicationViewModel();
            // The display tree is filled as soon as the view model is created.
            Assert.Equal(new[] { "Reports" }, application.AdditionalDisplays.Select(d => d.Label));
            Assert.Equal(new[] { "Company Snapshot" }, application.AdditionalDisplays[0].Children.Select(d => d.Label));

            application.AddComponentCommand.Execute("Price Chart");
            application.UpdateTickers(new List<string> { "ACME", "SP500" }, SortType.NONE);

            Assert.Equal(new[] { "ACME-US", "SP50" }, application.Instructions.Select(i => i.TickerSymbol));
            // Only the first instruction can be scripted, so the script holds ACME-US and not
            // SP50.
            Assert.True(application.Instructions[0].CanScript);
            Assert.False(application.Instructions[1].CanScript);
            Assert.True(application.RunCommand.CanExecute(null));

            application.RunCommand.Execute(null);

            string script;
            lock (StandInWorkstation.Scripts)
                script = StandInWorkstation.Scripts.Values.Last().Key;
            Assert.Contains("StartSBAction(\"PDF\")", script);
            Assert.Contains("ACME-US", script);
            Assert.DoesNotContain("SP50", script);
            // The view model stays running after Run until CancelCommand clears the flag.
            Assert.True(application.IsScriptRunning);

            application.CancelCommand.Execute(null);
            Assert.False(application.IsScriptRunning);
        }
    }
}
