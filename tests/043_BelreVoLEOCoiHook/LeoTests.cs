/*
 * Drives LEO inside an Excel application created by OfficeHost, plus one plain test of LEO's
 * delayed-action queue. For each test, the constructor signs a user in, sets DisableOfficeCache,
 * registers HookKeys.reg, connects the add-in and opens a workbook, and Dispose undoes most of
 * this. Tests act in two ways: they post COI events through the director (Post, and Macro for
 * LEO.Macro calls), or they type =FDS formulas into cells (Fds), and then they read the cells or
 * the event's properties. Parallel runs are turned off because every test signs the same user in
 * and out and writes the same per-user registry keys and static Globals.
 */
using System;
using System.IO;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.CoiAddin;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using BelreVo.Utilities.Atlas.Tests;
using Extensibility;
using Microsoft.Win32;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.LEO.CoiHook.Tests
{
    /// <summary>
    /// LEO in Excel as Office runs it: OfficeHost's Excel, with the =FDS worksheet functions' add-in
    /// loaded, whose calculation of a cell's =FDS(...) posts LEO.UDF and gives its result; OfficeHost's
    /// add-in and director load LEO from HookKeys.reg, the signed-in user's menus route its actions.
    /// </summary>
    public class LeoTests : IDisposable
    {
        /// <summary>
        /// Dispose deletes this whole key tree, so nothing stored under it during one test reaches
        /// the next.
        /// </summary>
        private const string ExcelLink = @"Software\BelreVo\Excel Link";

        /// <summary>What a cell shows for a formula LEO has not calculated.</summary>
        private const string NotCalculated = "#Calc";
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own add-in, Excel
        /// application and workbook.
        /// </summary>
        private readonly OfficeAddinClass _addin = new OfficeAddinClass();
        private readonly Excel.Application _excel = (Excel.Application)global::OfficeHost.Program.CreateApplication("excel");
        /// <summary>
        /// Passed by ref to both OnConnection and OnDisconnection; an empty array carries no custom
        /// arguments.
        /// </summary>
        private Array _custom = new object[0];

        /// <summary>
        /// The add-in is connected only after HookKeys.reg is registered, because the class comment
        /// says LEO is loaded from those keys. The workbook is added last so ActiveSheet and
        /// ActiveWorkbook exist in every test.
        /// </summary>
        public LeoTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                settings.SetValue("DisableOfficeCache", 1);
            global::OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"));
            _addin.OnConnection(_excel, ext_ConnectMode.ext_cm_Startup, _addin, ref _custom);
            _excel.Workbooks.Add();
        }

        /// <summary>
        /// Disconnects as a host shutdown and passes false to DeleteSubKeyTree, so a test that
        /// never created the Excel Link key does not throw here.
        /// </summary>
        public void Dispose()
        {
            _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
            Registry.CurrentUser.DeleteSubKeyTree(ExcelLink, false);
            StandInSignIn.SignOut();
        }

        /// <summary>
        /// Each read creates a new CoiDirectorClass; posting through any of them reaches the
        /// components loaded in the constructor.
        /// </summary>
        private static ICoiDirectorInternal Director => new CoiDirectorClass();

        /// <summary>
        /// Properties come in name and value pairs: Post("LEO.CheckCydaDexBody", "SELECTED_CELL",
        /// range) sets one property. An odd count throws on properties[i + 1]. The event is
        /// returned so callers can read what the handler wrote back, such as RESULT, and the assert
        /// fails the test when no component took the action.
        /// </summary>
        private static CoiEventImplClass Post(string actionId, params object[] properties)
        {
            var coiEvent = new CoiEventImplClass { ActionID = actionId };
            for (int i = 0; i < properties.Length; i += 2)
                coiEvent.SetProperty((string)properties[i], properties[i + 1]);
            Assert.True(Director.PostEventIfComponentLoaded(coiEvent), actionId + " reached no component");
            return coiEvent;
        }

        /// <summary>
        /// PARAMETERS is set to null when omitted. For example, Macro("SAVECACHE") posts
        /// NAME=SAVECACHE and returns the handler's RESULT, which is true in the cache test.
        /// </summary>
        private static object Macro(string name, object parameters = null) =>
            Post("LEO.Macro", "NAME", name, "PARAMETERS", parameters).GetProperty("RESULT");

        /// <summary>Excel calculates =FDS(symbol, request) in the cell.</summary>
        private object Fds(string address, string symbol, string request)
        {
            // Always targets the active sheet, so tests switch sheets with Activate before calling
            // it.
            Excel.Range cell = ((Excel.Worksheet)_excel.ActiveSheet).Range[address];
            // Symbol "ACME-US" and request "P_PRICE(0)" give =FDS("ACME-US","P_PRICE(0)"). Quotes
            // inside the arguments are not escaped.
            cell.Formula = "=FDS(\"" + symbol + "\",\"" + request + "\")";
            // Only this cell is calculated, which is why other =FDS cells still show #Calc until a
            // refresh action runs.
            cell.Calculate();
            return cell.Value2;
        }

        [Fact]
        public void AFormulaIsFetchedFromTheFormulaServiceOnceAutoRecalcIsOnAndThenAnsweredFromTheCache()
        {
            // Auto recalc is off by default: a formula not cached stays uncalculated.
            Assert.Equal(NotCalculated, Fds("A1", "ACME-US", "P_PRICE(0)"));

            // With auto-recalc on, an uncached formula is fetched from the formula service, and
            // the result is cached.
            Macro("SET_AUTOCALC", true);
            Assert.Equal(105.18, Fds("A1", "ACME-US", "P_PRICE(0)"));

            Macro("SET_AUTOCALC", false);
            // Lower-case symbol and request, with auto-recalc off, still get 105.18: the cache
            // lookup ignores case.
            Assert.Equal(105.18, Fds("A2", "acme-us", "p_price(0)"));
        }

        [Fact]
        public void RefreshingTheWorkbookFillsItsFdsCellsFromTheFormulaService()
        {
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveSheet;
            Assert.Equal(NotCalculated, Fds("A1", "ACME-US", "P_PRICE(0)"));
            Assert.Equal(NotCalculated, Fds("A2", "GLOBEX-US", "P_PRICE(0)"));

            // Both cells started as #Calc, so the values asserted below can only come from this
            // refresh.
            Post("LEO.RecalcAll");

            Assert.Equal(105.18, (object)sheet.Range["A1"].Value2);
            Assert.Equal(43.56, (object)sheet.Range["A2"].Value2);
        }

        [Fact]
        public void RefreshingTheSelectionFillsItsFdsCellsOnly()
        {
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveSheet;
            Fds("A1", "ACME-US", "P_PRICE(0)");
            Fds("A2", "GLOBEX-US", "P_PRICE(0)");
            // A2 becomes the whole selection, so RecalcSelected leaves A1 at #Calc.
            sheet.Range["A2"].Select();

            Post("LEO.RecalcSelected");

            Assert.Equal(NotCalculated, (object)sheet.Range["A1"].Value2);
            Assert.Equal(43.56, (object)sheet.Range["A2"].Value2);
        }

        [Fact]
        public void RefreshingTheWorksheetFillsTheFdsCellsOfTheSelectedSheetsOnly()
        {
            Excel.Worksheet first = (Excel.Worksheet)_excel.ActiveSheet;
            // Adding a worksheet activates it, so the GLOBEX formula lands on the second sheet and
            // first.Activate returns to the first.
            Excel.Worksheet second = (Excel.Worksheet)_excel.ActiveWorkbook.Worksheets.Add();
            Fds("A1", "GLOBEX-US", "P_PRICE(0)");
            first.Activate();
            Fds("A1", "ACME-US", "P_PRICE(0)");

            // Only the active first sheet is refreshed; the second sheet's A1 stays #Calc.
            Post("LEO.RecalcWorksheet");

            Assert.Equal(105.18, (object)first.Range["A1"].Value2);
            Assert.Equal(NotCalculated, (object)second.Range["A1"].Value2);
        }

        [Fact]
        public void AFormulaWithoutItsSymbolIsUncalculated()
        {
            Excel.Range cell = ((Excel.Worksheet)_excel.ActiveSheet).Range["A1"];
            // The symbol argument is left empty, and the cell stays at #Calc instead of showing an
            // error.
            cell.Formula = "=FDS(,\"P_PRICE(0)\")";
            cell.Calculate();
            Assert.Equal(NotCalculated, cell.Value2);
        }

        [Fact]
        public void TheSidebarsPrefetchOfAResultAsksLeoOnceTheFdsAddinAnswersItsVersion()
        {
            // TryPrefetchResult goes through the sidebar's Globals, so the application and
            // director must be set before it is called, and auto-recalc must be on for the service
            // to be asked.
            BelreVo.TaskPane.Lib.Globals.InitializeOfficeApplication(_excel);
            BelreVo.TaskPane.Lib.Globals.CoiDirector = Director;
            Macro("SET_AUTOCALC", true);

            Assert.True(FdsXlInterface.TryPrefetchResult("ACME-US", "P_PRICE(0)", out int rows, out int cols, out object data));

            // A single value is reported as 1 row by 1 column, with the value itself as data
            // rather than an array.
            Assert.Equal((1, 1), (rows, cols));
            Assert.Equal(105.18, data);
        }

        [Fact]
        public void SavingTheCacheWritesTheResultsToTheCacheSheetAndTheXmlPartWhichTheWorkbookAnswersFromLater()
        {
            Macro("SET_AUTOCALC", true);
            Assert.Equal(105.18, Fds("A1", "ACME-US", "P_PRICE(0)"));

            // SAVECACHE reports success as true in RESULT.
            Assert.Equal(true, Macro("SAVECACHE"));

            var workbook = _excel.ActiveWorkbook;
            // The cache sheet is named __FDSCACHE__. B1 holds a notice, and A1's comment holds the
            // cache keys, which take the symbol^request form.
            Excel.Worksheet cacheSheet = workbook.Worksheets["__FDSCACHE__"];
            Assert.StartsWith("This sheet contains BelreVo XML data", (string)cacheSheet.Range["B1"].Value2);
            Assert.Contains("ACME-US^P_PRICE(0)", cacheSheet.Range["A1"].Comment.Text());
            Assert.Equal(1, workbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache").Count);

            // The results kept in memory are dropped: the workbook's own cache answers.
            Macro("REMOVE_MEM_CACHE");
            // With memory cleared and auto-recalc off, neither the in-memory cache nor the service
            // can answer, so 105.18 in B1 must come from the cache saved in the workbook.
            Macro("SET_AUTOCALC", false);
            Assert.Equal(105.18, Fds("B1", "ACME-US", "P_PRICE(0)"));
        }

        [Fact]
        public void TheTroubleshootingPanesDeleteCacheRemovesTheXmlPartAndTheCacheSheetThroughTheFdsAddin()
        {
            Macro("SET_AUTOCALC", true);
            Fds("A1", "ACME-US", "P_PRICE(0)");
            Macro("SAVECACHE");
            // The troubleshooting action needs the application set and the tree log started before
            // it runs; its outcome is then read from the log text.
            BelreVo.TaskPane.Lib.Globals.InitializeOfficeApplication(_excel);
            TreeLogViewModel.Initialize();

            // Runs the action by its menu label.
            ActionHandlerViewModel.Run("3. Delete =FDS Cache");

            Assert.Contains("Deleted: Sheet Cache", TreeLogViewModel.ToString());
            Assert.Equal(0, _excel.ActiveWorkbook.CustomXMLParts.SelectByNamespace("urn:fdsformulacache").Count);
            Assert.DoesNotContain(_excel.ActiveWorkbook.Worksheets.Cast<Excel.Worksheet>(), sheet => sheet.Name == "__FDSCACHE__");
        }

        [Fact]
        public void DeactivatingReplacesTheFdsFormulasWithTheirValuesKeptInValidationAndReactivatingPutsThemBack()
        {
            // The new sheet becomes active, so D1 and D2 are written and refreshed on it.
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveWorkbook.Worksheets.Add();
            Fds("D1", "ACME-US", "P_PRICE(0)");
            Fds("D2", "GLOBEX-US", "P_PRICE(0)");
            // The values are calculated before deactivation, because deactivation keeps each
            // cell's value in place of its formula.
            Post("LEO.RecalcWorksheet");

            // DialogAnswerer collects the text of every dialog shown inside the block;
            // Texts.Single() checks that exactly one appeared.
            using (var answerer = new DialogAnswerer(0))
            {
                Post("LEO.DeactivateFDSCodes");
                Assert.Equal("Please save this spreadsheet as an Excel Template before using Template Management.", answerer.Texts.Single());
            }
            Assert.Equal(105.18, (object)sheet.Range["D1"].Value2);
            Assert.Equal(43.56, (object)sheet.Range["D2"].Value2);
            Assert.False((bool)sheet.Range["D1"].HasFormula);
            // The removed formula is kept as the cell's validation input message, which
            // reactivation reads back.
            Assert.Equal("=FDS(\"ACME-US\",\"P_PRICE(0)\")", sheet.Range["D1"].Validation.InputMessage);

            using (var answerer = new DialogAnswerer(0))
            {
                Post("LEO.ReactivateFDSCodes");
                Assert.Equal("SUCCESS. LEO Run has been restored.", answerer.Texts.Single());
            }
            Assert.Equal("=FDS(\"ACME-US\",\"P_PRICE(0)\")", (string)sheet.Range["D1"].Formula);
            Assert.Equal("=FDS(\"GLOBEX-US\",\"P_PRICE(0)\")", (string)sheet.Range["D2"].Formula);
        }

        [Fact]
        public void DeactivatingAnUncalculatedWorkbookAsksFirstAndAnsweredWithCancelChangesNothing()
        {
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveSheet;
            Fds("A1", "ACME-US", "P_PRICE(0)");

            // Here A1 was never refreshed, so deactivation shows a warning first. Two dialogs
            // appear and are answered in turn with the two values given, and afterwards A1 still
            // holds its formula.
            using (var answerer = new DialogAnswerer(0, 1))
            {
                Post("LEO.DeactivateFDSCodes");
                Assert.Equal(2, answerer.Texts.Count);
                Assert.StartsWith("There are formulas already containing incompatible calculation flags.", answerer.Texts[0]);
            }
            Assert.Equal("=FDS(\"ACME-US\",\"P_PRICE(0)\")", (string)sheet.Range["A1"].Formula);
        }

        [Fact]
        public void ACellIsPartOfACydaDexTableWhenASheetNameOfTheTableCoversIt()
        {
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveSheet;
            // Only the workbook name below matters for the check. The name is scoped to Sheet1 and
            // covers A1:C3, so B2 lies inside it and D4 outside.
            sheet.Range["A1"].Formula = "=CYDADEX(\"ACME-US\",\"P_PRICE\",0,B2)";
            _excel.ActiveWorkbook.Names.Add("Sheet1!_cydadex.table1", "=Sheet1!$A$1:$C$3");

            // The handler writes RESULT and, when the cell is covered, the covering Name as
            // CYDADEX_NAME; outside a table, CYDADEX_NAME stays null.
            var inside = Post("LEO.CheckCydaDexBody", "SELECTED_CELL", sheet.Range["B2"]);
            Assert.Equal(true, inside.GetProperty("RESULT"));
            Assert.Equal("Sheet1!_cydadex.table1", ((Excel.Name)inside.GetProperty("CYDADEX_NAME")).Name);

            var outside = Post("LEO.CheckCydaDexBody", "SELECTED_CELL", sheet.Range["D4"]);
            Assert.Equal(false, outside.GetProperty("RESULT"));
            Assert.Null(outside.GetProperty("CYDADEX_NAME"));
        }

        [Fact]
        public void ACydaDexInputAddressIsReadRelativeToTheFormulaCell()
        {
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveSheet;
            // A1 is selected on purpose. Read against the selection, R[1]C would give $A$2; read
            // against the formula cell D5, it gives row 5+1 in column D, which is $D$6.
            sheet.Range["A1"].Select();
            var udf = new CoiEventImplClass();
            udf.SetProperty("NAME", "CYDADEX");
            udf.SetProperty("IDENTIFIERS", "R[1]C");
            udf.SetProperty("IDENTIFIERS_IS_ADDRESS", true);
            udf.SetProperty("DATA_ITEMS", "=P_PRICE");

            var formula = CydaDex.CydaDexFormula.Create(sheet.Range["D5"], udf);

            Assert.Equal("$D$6", formula.Identifiers.Range.get_Address());
        }

        [Fact]
        public void OfficeHostsExcelShowsLeosRibbonAndPassesItsCommandsToLeo()
        {
            // The input line LEO.RecalcAll clicks that ribbon button in OfficeHost's own Excel,
            // which is separate from the one built by the constructor.
            var output = new StringWriter();
            // Its Excel has no workbook open: the refresh's error box is closed.
            using (new DialogAnswerer())
                global::OfficeHost.Program.Run(new[] { "excel" }, new StringReader("LEO.RecalcAll\n"), output);

            // The output lists the button with its label "Refresh Workbook" and kind "command".
            Assert.Contains("button LEO.RecalcAll \"Refresh Workbook\" (command)", output.ToString());
            Assert.Contains("LEO.RecalcAll: clicked", output.ToString());
        }

        [Fact]
        public void RefreshingTheWorkbookFillsFdsCellsThatLieApartOnTwoSheets()
        {
            Excel.Worksheet first = (Excel.Worksheet)_excel.ActiveSheet;
            // Adding the sheet after the first one also activates it, so B2 goes on the second
            // sheet. A1 and C3 go on the first sheet, with gaps between them.
            Excel.Worksheet second = (Excel.Worksheet)_excel.ActiveWorkbook.Worksheets.Add(After: first);
            Fds("B2", "ACME-US", "P_PRICE_OPEN(0)");
            first.Activate();
            Fds("A1", "ACME-US", "P_PRICE(0)");
            Fds("C3", "GLOBEX-US", "P_PRICE(0)");

            // One workbook refresh reaches scattered cells on both sheets, including the
            // P_PRICE_OPEN request on the second.
            Post("LEO.RecalcAll");

            Assert.Equal(105.18, (object)first.Range["A1"].Value2);
            Assert.Equal(43.56, (object)first.Range["C3"].Value2);
            Assert.Equal(104.36, (object)second.Range["B2"].Value2);
        }
    }

    /// <summary>LEO's queue of actions put off until its next run: a plain list, needing no Excel.</summary>
    public class DelayedActionTests
    {
        /// <summary>
        /// Trace: the first ExecuteActions runs the two queued actions (runs 1, then 2), while the
        /// first of them queues +10, which does not run yet. The second call runs only that +10,
        /// giving 12. So each call runs just the actions queued before it started and drops them
        /// once run.
        /// </summary>
        [Fact]
        public void AnActionQueuedWhileDelayedActionsRunRunsNextTime()
        {
            var delayed = new DelayedAction();
            var runs = 0;
            delayed.QueueAction(() => { runs++; delayed.QueueAction(() => runs += 10); });
            delayed.QueueAction(() => runs++);

            delayed.ExecuteActions();
            Assert.Equal(2, runs);
            delayed.ExecuteActions();
            Assert.Equal(12, runs);
        }
    }
}
