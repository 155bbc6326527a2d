// Stands in for Office (Excel): the application, its events, and the class that `new Application()` and
// CreateObject("Excel.Application") make. The interface's first part is the copy in
// 033_BelreVoCOIWidgetsCoiHook (ActiveWorkbook, _Default); this part adds what the callers use.
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public partial interface _Application
    {
        string Name { get; }
        string Version { get; }
        bool Visible { get; set; }

        /// <summary>While false, the application raises none of its events.</summary>
        bool EnableEvents { get; set; }

        Workbooks Workbooks { get; }
        dynamic ActiveSheet { get; }
        Range ActiveCell { get; }
        dynamic Selection { get; }

        /// <summary>Range["A1"] on the active sheet.</summary>
        RangeIndexer Range { get; }

        Range Cells { get; }
        Names Names { get; }
        void Quit();

        bool DisplayAlerts { get; set; }
        bool DisplayFormulaBar { get; set; }
        XlWindowState WindowState { get; set; }

        /// <summary>The size of Excel's window in points.</summary>
        double Width { get; set; }
        double Height { get; set; }

        /// <summary>The user's name, the account's.</summary>
        string UserName { get; set; }
        bool ScreenUpdating { get; set; }
        bool Interactive { get; set; }
        bool DisplayFullScreen { get; set; }
        XlCalculation Calculation { get; set; }
        XlCalculationInterruptKey CalculationInterruptKey { get; set; }

        /// <summary>Whether cells are marked to be cut or copied (none: 0).</summary>
        XlCutCopyMode CutCopyMode { get; set; }

        /// <summary>The user's start-up folder (XLSTART), under the application data folder.</summary>
        string StartupPath { get; }
        Microsoft.Office.Core.MsoAutomationSecurity AutomationSecurity { get; set; }
        int Hwnd { get; }

        /// <summary>The ranges (two to thirty, of one sheet) as one: their areas, joined where together they make one rectangle.</summary>
        Range Union(Range Arg1, Range Arg2, [Optional] object Arg3, [Optional] object Arg4, [Optional] object Arg5, [Optional] object Arg6, [Optional] object Arg7, [Optional] object Arg8, [Optional] object Arg9, [Optional] object Arg10, [Optional] object Arg11, [Optional] object Arg12, [Optional] object Arg13, [Optional] object Arg14, [Optional] object Arg15, [Optional] object Arg16, [Optional] object Arg17, [Optional] object Arg18, [Optional] object Arg19, [Optional] object Arg20, [Optional] object Arg21, [Optional] object Arg22, [Optional] object Arg23, [Optional] object Arg24, [Optional] object Arg25, [Optional] object Arg26, [Optional] object Arg27, [Optional] object Arg28, [Optional] object Arg29, [Optional] object Arg30);

        /// <summary>
        /// A name or reference evaluated: the range it names; else the value of a formula the stand-in calculates
        /// (Calculation), or Excel's error value: #NAME? for a name it does not know, #VALUE! for no formula.
        /// </summary>
        dynamic Evaluate(object Name);

        /// <summary>Runs a workbook's macro; the stand-in holds no macros and refuses, as Excel does for a macro it cannot find.</summary>
        object Run([Optional] object Macro);

        Microsoft.Office.Core.CommandBars CommandBars { get; }

        /// <summary>Whether workbooks are calculated before they are saved (manual calculation).</summary>
        bool CalculateBeforeSave { get; set; }

        /// <summary>The macro Excel runs after the user enters data in a cell; the stand-in runs none.</summary>
        string OnEntry { get; set; }

        /// <summary>Names Excel's Undo command (Text) and the macro it runs (Procedure) after a macro's change.</summary>
        void OnUndo(string Text, string Procedure);

        /// <summary>The chart being edited; this stand-in activates none.</summary>
        Chart ActiveChart { get; }

        /// <summary>The active workbook's window; null when no workbook is open.</summary>
        Window ActiveWindow { get; }

        /// <summary>The area a window may take in Excel's window, in points; the stand-in's is the screen's working area.</summary>
        double UsableWidth { get; }
        double UsableHeight { get; }

        /// <summary>The built-in dialogs; the stand-in's are cancelled at once.</summary>
        Dialogs Dialogs { get; }

        /// <summary>Sends keys to the active window; the stand-in has no window to take them.</summary>
        void SendKeys(object Keys, [Optional] object Wait);

        WorksheetFunction WorksheetFunction { get; }

        /// <summary>The active sheet's rows and columns.</summary>
        Range Rows { get; }
        Range Columns { get; }

        /// <summary>The cells both ranges hold (of each pair of their areas); null when they don't overlap.</summary>
        Range Intersect(Range Arg1, Range Arg2);

        /// <summary>The status bar's text; false: Excel's own.</summary>
        dynamic StatusBar { get; set; }

        XlEnableCancelKey EnableCancelKey { get; set; }

        /// <summary>The cell whose worksheet function is being calculated (CallFunction); null outside one.</summary>
        dynamic Caller { get; }

        /// <summary>Lets Excel see whether the user pressed Esc; the stand-in has no keyboard.</summary>
        void CheckAbort([Optional] object KeepAbort);

        /// <summary>The file name the user gives in a Save As dialog; the stand-in shows none and answers false, as when the user cancels.</summary>
        dynamic GetSaveAsFilename([Optional] object InitialFilename, [Optional] object FileFilter, [Optional] object FilterIndex, [Optional] object Title, [Optional] object ButtonText);

        /// <summary>A formula's references converted between A1 and R1C1 (relative to A1 unless RelativeTo is given).</summary>
        dynamic ConvertFormula(object Formula, XlReferenceStyle FromReferenceStyle, [Optional] object ToReferenceStyle, [Optional] object ToAbsolute, [Optional] object RelativeTo);

        /// <summary>The international settings (International[xlListSeparator]): those of the invariant culture.</summary>
        InternationalIndexer International { get; }
        dynamic get_International([Optional] object Index);

        /// <summary>Recalculation; the stand-in calculates no formulas, so these change nothing.</summary>
        void Calculate();
        void CalculateFull();
        void CalculateFullRebuild();

        /// <summary>Iterative calculation settings, kept as set.</summary>
        bool Iteration { get; set; }
        int MaxIterations { get; set; }
        double MaxChange { get; set; }

        /// <summary>FileDialog[Type]: the application's file or folder dialog (office's FileDialog).</summary>
        Microsoft.Office.Core.FileDialogIndexer FileDialog { get; }
        Microsoft.Office.Core.FileDialog get_FileDialog(Microsoft.Office.Core.MsoFileDialogType Type);

        /// <summary>The application's build; the stand-in's is 0.</summary>
        int Build { get; }

        /// <summary>The printer the application prints on; the stand-in prints nothing and keeps the name set.</summary>
        string ActivePrinter { get; set; }

        /// <summary>The spelling options (IgnoreCaps, IgnoreMixedDigits, IgnoreFileNames, SuggestMainOnly, DictLang), kept as set.</summary>
        dynamic SpellingOptions { get; }

        /// <summary>AutoCorrect's replacements: ReplacementList() as a two-column array, AddReplacement(What, Replacement).</summary>
        dynamic AutoCorrect { get; }

        /// <summary>The stand-in has no spelling dictionary: a word is misspelled only when a custom dictionary
        /// file is given and the word, neither in it nor a number, is not.</summary>
        bool CheckSpelling(string Word, [Optional] object CustomDictionary, [Optional] object IgnoreUppercase);
    }

    public delegate void AppEvents_SheetSelectionChangeEventHandler(object Sh, Range Target);

    public delegate void AppEvents_SheetActivateEventHandler(object Sh);

    public delegate void AppEvents_WorkbookActivateEventHandler(Workbook Wb);

    public delegate void AppEvents_WorkbookNewSheetEventHandler(Workbook Wb, object Sh);

    public delegate void AppEvents_WindowActivateEventHandler(Workbook Wb, Window Wn);

    [ComImport, Guid("CA71BEF5-51F2-4E5C-90B7-053F2603508C")]
    public interface AppEvents_Event
    {
        event AppEvents_SheetSelectionChangeEventHandler SheetSelectionChange;
        event AppEvents_SheetActivateEventHandler SheetActivate;
        event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        event AppEvents_WorkbookNewSheetEventHandler WorkbookNewSheet;
        event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        event AppEvents_WindowActivateEventHandler WindowActivate;
    }

    [ComImport, Guid("F020291C-FE76-4254-81CD-61B23EF90DA8"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application, AppEvents_Event
    {
    }

    [ProgId("Excel.Application"), ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ApplicationClass : Application
    {
        private readonly WorkbooksClass _workbooks;

        public ApplicationClass()
        {
            _workbooks = new WorkbooksClass(this);
            Functions = new WorksheetFunctions(this);
        }

        internal WorkbookClass ActiveBook { get; private set; }

        private WorksheetClass ActiveWorksheet => ActiveBook?.ActiveSheetObject;

        private WorksheetClass ActiveWorksheetOrFail => ActiveWorksheet ?? throw A1.Error("No workbook is open.");

        public string Name => "Microsoft Excel";
        public string _Default => Name;
        public string Version => "16.0";
        public bool Visible { get; set; }
        public bool EnableEvents { get; set; } = true;
        public Workbooks Workbooks => _workbooks;
        public Workbook ActiveWorkbook => ActiveBook;
        public dynamic ActiveSheet => ActiveWorksheet;
        public Range ActiveCell => ActiveWorksheet?.ActiveCellRange;
        public dynamic Selection => (object)ActiveWorksheet?.SelectedChart ?? ActiveWorksheet?.SelectedRange;
        public RangeIndexer Range => new RangeIndexer((cell1, cell2) => ActiveWorksheetOrFail.Resolve(cell1, cell2, null));
        public Range Cells => ActiveWorksheetOrFail.Cells;
        public Names Names => (ActiveBook ?? throw A1.Error("No workbook is open.")).Names;
        public bool DisplayAlerts { get; set; } = true;
        public bool DisplayFormulaBar { get; set; } = true;
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;
        public double Width { get; set; }
        public double Height { get; set; }
        public string UserName { get; set; } = Environment.UserName;
        public bool ScreenUpdating { get; set; } = true;
        public bool Interactive { get; set; } = true;
        public bool DisplayFullScreen { get; set; }
        private XlCalculation _calculation = XlCalculation.xlCalculationAutomatic;

        /// <summary>Turned automatic (or semiautomatic), the cells marked dirty are calculated.</summary>
        public XlCalculation Calculation
        {
            get => _calculation;
            set
            {
                _calculation = value;
                if (value != XlCalculation.xlCalculationManual)
                    Functions.CalculateDirty();
            }
        }
        public string StartupPath => System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Excel", "XLSTART");
        public XlCalculationInterruptKey CalculationInterruptKey { get; set; } = XlCalculationInterruptKey.xlAnyKey;
        public XlCutCopyMode CutCopyMode { get; set; }

        /// <summary>The cells that Copy put on the clipboard, which PasteSpecial pastes while CutCopyMode is xlCopy.</summary>
        internal RangeClass CopiedCells;
        public Microsoft.Office.Core.MsoAutomationSecurity AutomationSecurity { get; set; } = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityLow;
        public int Hwnd => 0;
        public Chart ActiveChart => ActiveWorksheet?.SelectedChart?.Chart;

        public Range Union(Range Arg1, Range Arg2, [Optional] object Arg3, [Optional] object Arg4, [Optional] object Arg5, [Optional] object Arg6, [Optional] object Arg7, [Optional] object Arg8, [Optional] object Arg9, [Optional] object Arg10, [Optional] object Arg11, [Optional] object Arg12, [Optional] object Arg13, [Optional] object Arg14, [Optional] object Arg15, [Optional] object Arg16, [Optional] object Arg17, [Optional] object Arg18, [Optional] object Arg19, [Optional] object Arg20, [Optional] object Arg21, [Optional] object Arg22, [Optional] object Arg23, [Optional] object Arg24, [Optional] object Arg25, [Optional] object Arg26, [Optional] object Arg27, [Optional] object Arg28, [Optional] object Arg29, [Optional] object Arg30)
        {
            Range union = Union(Arg1, Arg2);
            foreach (object more in new[] { Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30 })
                if (A1.Given(more) is Range next)
                    union = Union(union, next);
            return union;
        }

        /// <summary>Runs what an add-in registered under the macro's name (as Excel runs an XLL's command) and answers its result.</summary>
        public object Run([Optional] object Macro)
        {
            if (Functions.TryRun(Convert.ToString(A1.Given(Macro)), out object result))
                return result;
            throw A1.Error("Cannot run the macro '" + A1.Given(Macro) + "'. The macro may not be available in this workbook.");
        }

        public dynamic Evaluate(object Name)
        {
            string text = (Convert.ToString(A1.Given(Name)) ?? "").Trim().TrimStart('=');
            if (text.Length == 0)
                return Microsoft.Office.Interop.Excel.Calculation.ErrorValue;
            try
            {
                return ActiveWorksheetOrFail.Resolve(text, null, null);
            }
            catch (COMException)
            {
            }
            if (Microsoft.Office.Interop.Excel.Calculation.TryCalculate(ActiveWorksheetOrFail, text, 0, out object value))
                return value;
            if (System.Text.RegularExpressions.Regex.IsMatch(text, @"^[A-Za-z_\\][\w.]*$"))
                return Microsoft.Office.Interop.Excel.Calculation.ErrorName;
            throw A1.Error("The stand-in calculates no such formula: " + text + ".");
        }

        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBarsClass();
        public bool CalculateBeforeSave { get; set; } = true;
        public string OnEntry { get; set; } = "";

        /// <summary>The caption of Excel's Undo command and the macro it runs, as OnUndo set them last.</summary>
        public string UndoText { get; private set; } = "";
        public string UndoProcedure { get; private set; } = "";

        public void OnUndo(string Text, string Procedure)
        {
            UndoText = Text;
            UndoProcedure = Procedure;
        }

        private Range Union(Range Arg1, Range Arg2)
        {
            var first = (RangeClass)Arg1;
            var second = (RangeClass)Arg2;
            if (first.Sheet != second.Sheet)
                throw A1.Error("Union method of Application class failed: the ranges are on different sheets.");
            return RangeClass.Join(first.AreaList.Concat(second.AreaList));
        }
        public Window ActiveWindow => ActiveBook?.Window;
        public double UsableWidth => System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width * 0.75;
        public double UsableHeight => System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height * 0.75;
        public Dialogs Dialogs { get; } = new DialogsClass();

        public void SendKeys(object Keys, [Optional] object Wait)
        {
        }

        public Range Rows => ActiveWorksheetOrFail.Rows;
        public Range Columns => ActiveWorksheetOrFail.Columns;
        public bool Iteration { get; set; }
        public int MaxIterations { get; set; } = 100;
        public double MaxChange { get; set; } = 0.001;

        public dynamic StatusBar { get; set; } = false;
        public XlEnableCancelKey EnableCancelKey { get; set; } = XlEnableCancelKey.xlInterrupt;

        private Range _caller;
        public dynamic Caller => _caller;

        /// <summary>The worksheet functions that add-ins registered, and the calculation of the cells that call them.</summary>
        internal readonly WorksheetFunctions Functions;

        /// <summary>
        /// Registers an add-in's worksheet function under its name, as Excel does for an XLL's functions
        /// when it loads the add-in: a cell's formula calling it is calculated by calling it with the
        /// values of its arguments.
        /// </summary>
        public void RegisterFunction(string name, Func<object[], object> function) => Functions.Register(name, function);

        /// <summary>
        /// Calculates a worksheet function of an add-in for the cell, as Excel calls it while it
        /// calculates the cell's formula: Caller is the cell while the function runs, and the value
        /// the function gives becomes the cell's value.
        /// </summary>
        public object CallFunction(Range cell, Func<object> function)
        {
            var previous = _caller;
            _caller = cell;
            try
            {
                var value = function();
                ((RangeClass)cell).Sheet.Peek(((RangeClass)cell).Row1, ((RangeClass)cell).Column1).Constant = value;
                return value;
            }
            finally
            {
                _caller = previous;
            }
        }

        public void CheckAbort([Optional] object KeepAbort)
        {
        }

        public dynamic GetSaveAsFilename([Optional] object InitialFilename, [Optional] object FileFilter, [Optional] object FilterIndex, [Optional] object Title, [Optional] object ButtonText) => false;

        public dynamic ConvertFormula(object Formula, XlReferenceStyle FromReferenceStyle, [Optional] object ToReferenceStyle, [Optional] object ToAbsolute, [Optional] object RelativeTo)
        {
            var relativeTo = A1.Given(RelativeTo) as RangeClass;
            int row = relativeTo?.Row1 ?? 1, column = relativeTo?.Column1 ?? 1;
            var to = A1.Given(ToReferenceStyle) is XlReferenceStyle style ? style : FromReferenceStyle;
            var text = Convert.ToString(Formula);
            if (FromReferenceStyle == to)
                return text;
            // A reference alone converts as a formula would.
            var formula = text.StartsWith("=") ? text : "=" + text;
            var converted = to == XlReferenceStyle.xlR1C1 ? RangeClass.ToR1C1(formula, row, column) : RangeClass.ToA1(formula, row, column);
            return text.StartsWith("=") ? converted : converted.Substring(1);
        }

        public InternationalIndexer International => new InternationalIndexer();
        public dynamic get_International([Optional] object Index) => International[(XlApplicationInternational)A1.Given(Index)];

        public Range Intersect(Range Arg1, Range Arg2)
        {
            var first = (RangeClass)Arg1;
            var second = (RangeClass)Arg2;
            if (first.Sheet != second.Sheet)
                throw A1.Error("Intersect method of Application class failed: the ranges are on different sheets.");
            var common = (from a in first.AreaList
                          from b in second.AreaList
                          let r1 = Math.Max(a.Row1, b.Row1)
                          let c1 = Math.Max(a.Column1, b.Column1)
                          let r2 = Math.Min(a.Row2, b.Row2)
                          let c2 = Math.Min(a.Column2, b.Column2)
                          where r1 <= r2 && c1 <= c2
                          select new RangeClass(first.Sheet, r1, c1, r2, c2)).ToList();
            return common.Count == 0 ? null : RangeClass.Join(common);
        }

        public void Calculate()
        {
        }

        public void CalculateFull()
        {
        }

        public void CalculateFullRebuild()
        {
        }

        public WorksheetFunction WorksheetFunction { get; } = new WorksheetFunctionClass();
        public Microsoft.Office.Core.FileDialogIndexer FileDialog { get; } = new Microsoft.Office.Core.FileDialogIndexer(
            new System.Collections.Generic.KeyValuePair<string, string>("Excel Workbook", "*.xlsx"),
            new System.Collections.Generic.KeyValuePair<string, string>("Excel Macro-Enabled Workbook", "*.xlsm"),
            new System.Collections.Generic.KeyValuePair<string, string>("Excel Binary Workbook", "*.xlsb"),
            new System.Collections.Generic.KeyValuePair<string, string>("Excel 97-2003 Workbook", "*.xls"));
        public Microsoft.Office.Core.FileDialog get_FileDialog(Microsoft.Office.Core.MsoFileDialogType Type) => FileDialog[Type];
        public int Build => 0;
        public string ActivePrinter { get; set; } = "";
        public dynamic SpellingOptions { get; } = new SpellingOptionsClass();
        public dynamic AutoCorrect { get; } = new AutoCorrectClass();

        public bool CheckSpelling(string Word, [Optional] object CustomDictionary, [Optional] object IgnoreUppercase)
        {
            if (string.IsNullOrEmpty(Word) || !Word.Any(char.IsLetter))
                return true;
            if (!(A1.Given(CustomDictionary) is string dictionary) || !System.IO.File.Exists(dictionary))
                return true;
            return System.IO.File.ReadAllLines(dictionary).Any(line => string.Equals(line.Trim(), Word, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Closes every workbook without saving.</summary>
        /// <summary>The real-time data servers of the =RTD cells.</summary>
        internal readonly RtdServers Rtd = new RtdServers();

        public void Quit()
        {
            Rtd.Quit();
            _workbooks.Books.Clear();
            ActiveBook = null;
        }

        public event AppEvents_SheetSelectionChangeEventHandler SheetSelectionChange;
        public event AppEvents_SheetActivateEventHandler SheetActivate;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_WorkbookNewSheetEventHandler WorkbookNewSheet;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_WindowActivateEventHandler WindowActivate;

        internal void ActivateBook(WorkbookClass book)
        {
            if (ActiveBook == book)
                return;
            ActiveBook = book;
            if (EnableEvents)
                WorkbookActivate?.Invoke(book);
        }

        internal void RemoveBook(WorkbookClass book)
        {
            _workbooks.Books.Remove(book);
            if (ActiveBook != book)
                return;
            ActiveBook = null;
            if (_workbooks.Books.Count > 0)
                ActivateBook(_workbooks.Books[_workbooks.Books.Count - 1]);
        }

        /// <summary>Raises WorkbookBeforeClose; false when a handler cancelled the close.</summary>
        internal bool OnWorkbookBeforeClose(WorkbookClass book)
        {
            bool cancel = false;
            if (EnableEvents)
                WorkbookBeforeClose?.Invoke(book, ref cancel);
            return !cancel;
        }

        internal void OnSheetSelectionChange(WorksheetClass sheet, Range target)
        {
            if (EnableEvents)
                SheetSelectionChange?.Invoke(sheet, target);
        }

        internal void OnSheetActivate(WorksheetClass sheet)
        {
            if (EnableEvents)
                SheetActivate?.Invoke(sheet);
        }

        internal void OnWorkbookNewSheet(WorkbookClass book, WorksheetClass sheet)
        {
            if (EnableEvents)
                WorkbookNewSheet?.Invoke(book, sheet);
        }
    }

    /// <summary>Application.SpellingOptions, kept as set.</summary>
    public class SpellingOptionsClass
    {
        public bool IgnoreCaps { get; set; }
        public bool IgnoreMixedDigits { get; set; }
        public bool IgnoreFileNames { get; set; }
        public bool SuggestMainOnly { get; set; }
        public int DictLang { get; set; } = 1033;
    }

    /// <summary>Application.AutoCorrect: its replacement table, empty until AddReplacement fills it.</summary>
    public class AutoCorrectClass
    {
        private readonly System.Collections.Generic.List<(string What, string Replacement)> _list = new System.Collections.Generic.List<(string, string)>();

        public object ReplacementList([Optional] object Index)
        {
            var based = Array.CreateInstance(typeof(object), new[] { _list.Count, 2 }, new[] { 1, 1 });
            for (int i = 0; i < _list.Count; i++)
            {
                based.SetValue(_list[i].What, i + 1, 1);
                based.SetValue(_list[i].Replacement, i + 1, 2);
            }
            return based;
        }

        public object AddReplacement(string What, string Replacement)
        {
            _list.RemoveAll(r => string.Equals(r.What, What, StringComparison.OrdinalIgnoreCase));
            _list.Add((What, Replacement));
            return true;
        }
    }
}
