// Stands in for Office (Excel): the application, its events, and the class that `new Application()` and
// CreateObject("Excel.Application") make. The interface's first part is the copy in
// 033_BelreVoCOIWidgetsCoiHook (ActiveWorkbook, _Default); this part adds what the callers use.
using System;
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
    }

    public delegate void AppEvents_SheetSelectionChangeEventHandler(object Sh, Range Target);

    public delegate void AppEvents_SheetActivateEventHandler(object Sh);

    public delegate void AppEvents_WorkbookActivateEventHandler(Workbook Wb);

    public delegate void AppEvents_WorkbookNewSheetEventHandler(Workbook Wb, object Sh);

    [ComImport, Guid("CA71BEF5-51F2-4E5C-90B7-053F2603508C")]
    public interface AppEvents_Event
    {
        event AppEvents_SheetSelectionChangeEventHandler SheetSelectionChange;
        event AppEvents_SheetActivateEventHandler SheetActivate;
        event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        event AppEvents_WorkbookNewSheetEventHandler WorkbookNewSheet;
        event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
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
        public dynamic Selection => ActiveWorksheet?.SelectedRange;
        public RangeIndexer Range => new RangeIndexer((cell1, cell2) => ActiveWorksheetOrFail.Resolve(cell1, cell2, null));
        public Range Cells => ActiveWorksheetOrFail.Cells;
        public Names Names => (ActiveBook ?? throw A1.Error("No workbook is open.")).Names;

        /// <summary>Closes every workbook without saving.</summary>
        public void Quit()
        {
            _workbooks.Books.Clear();
            ActiveBook = null;
        }

        public event AppEvents_SheetSelectionChangeEventHandler SheetSelectionChange;
        public event AppEvents_SheetActivateEventHandler SheetActivate;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_WorkbookNewSheetEventHandler WorkbookNewSheet;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;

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
}
