// Stands in for Office (Excel): a workbook, its sheets and names, and the class behind it.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("DD1071C8-1E93-488D-B555-BF114C1D71F9")]
    public interface _Workbook
    {
        string Name { get; }
        string FullName { get; }
        Application Application { get; }
        Sheets Worksheets { get; }
        Sheets Sheets { get; }
        dynamic ActiveSheet { get; }
        Names Names { get; }

        /// <summary>The workbook's custom properties (a DocumentProperties).</summary>
        dynamic CustomDocumentProperties { get; }

        /// <summary>The workbook's built-in properties (a DocumentProperties).</summary>
        dynamic BuiltinDocumentProperties { get; }

        /// <summary>False after a change; Save sets it, as nothing is written to disk here.</summary>
        bool Saved { get; set; }

        /// <summary>The folder the workbook was saved in; empty for one never saved.</summary>
        string Path { get; }

        /// <summary>The workbook's windows; the stand-in opens none.</summary>
        Windows Windows { get; }

        /// <summary>The workbook's cell styles, by name.</summary>
        Styles Styles { get; }

        void Save();
        void Activate();
        void Close([Optional] object SaveChanges, [Optional] object Filename, [Optional] object RouteWorkbook);
    }

    [ComImport, Guid("C41B45BD-6C99-4C1B-BDEB-148DB090FA4E")]
    public interface Workbook : _Workbook
    {
    }

    public class WorkbookClass : Workbook
    {
        internal readonly ApplicationClass App;
        internal readonly List<WorksheetClass> SheetList = new List<WorksheetClass>();
        internal readonly List<NameClass> NameList = new List<NameClass>();

        internal WorkbookClass(ApplicationClass app, string name)
        {
            App = app;
            Name = name;
            SheetList.Add(ActiveSheetObject = new WorksheetClass(this, "Sheet1"));
        }

        internal WorksheetClass ActiveSheetObject { get; private set; }

        public string Name { get; }

        /// <summary>A workbook that was never saved has no path: its full name is its name.</summary>
        public string FullName => Name;

        public Application Application => App;
        public Sheets Worksheets => new SheetsClass(this);
        public Sheets Sheets => new SheetsClass(this);
        public dynamic ActiveSheet => ActiveSheetObject;
        public Names Names => new NamesClass(this, null);
        public dynamic CustomDocumentProperties { get; } = new Microsoft.Office.Core.DocumentPropertiesClass();
        public dynamic BuiltinDocumentProperties { get; } = new Microsoft.Office.Core.DocumentPropertiesClass();
        public bool Saved { get; set; }
        public string Path => "";
        public Windows Windows { get; } = new WindowsClass();
        public Styles Styles { get; } = new StylesClass();

        public void Save()
        {
            Saved = true;
        }

        public void Activate()
        {
            App.ActivateBook(this);
        }

        /// <summary>Closes the workbook unless a WorkbookBeforeClose handler cancels; nothing is saved.</summary>
        public void Close([Optional] object SaveChanges, [Optional] object Filename, [Optional] object RouteWorkbook)
        {
            if (App.OnWorkbookBeforeClose(this))
                App.RemoveBook(this);
        }

        internal WorksheetClass FindSheet(string name)
        {
            return SheetList.Find(sheet => string.Equals(sheet.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        internal void ActivateSheet(WorksheetClass sheet)
        {
            if (ActiveSheetObject == sheet)
                return;
            ActiveSheetObject = sheet;
            App.OnSheetActivate(sheet);
        }

        /// <summary>A defined name as a reference gives it: "Name" or "Sheet1!Name"; a sheet's own names come first.</summary>
        internal NameClass FindName(string reference, WorksheetClass from)
        {
            string name = A1.SplitSheet(reference, out string sheetName);
            WorksheetClass scope = sheetName == null ? null : FindSheet(sheetName);
            if (sheetName != null && scope == null)
                return null;
            return NameList.Find(n => n.Scope == (scope ?? from) && n.Matches(name))
                ?? (sheetName == null ? NameList.Find(n => n.Scope == null && n.Matches(name)) : null);
        }
    }
}
