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

        /// <summary>The workbook's chart sheets; the stand-in makes none.</summary>
        Sheets Charts { get; }
        dynamic ActiveSheet { get; }
        Names Names { get; }

        /// <summary>The workbook's custom properties (a DocumentProperties).</summary>
        dynamic CustomDocumentProperties { get; }

        /// <summary>The workbook's built-in properties (a DocumentProperties).</summary>
        dynamic BuiltinDocumentProperties { get; }

        /// <summary>The custom XML parts stored in the workbook.</summary>
        Microsoft.Office.Core.CustomXMLParts CustomXMLParts { get; }

        /// <summary>False after a change; Save sets it, as nothing is written to disk here.</summary>
        bool Saved { get; set; }

        /// <summary>The folder the workbook was saved in; empty for one never saved.</summary>
        string Path { get; }

        /// <summary>The workbook's windows; the stand-in opens none.</summary>
        Windows Windows { get; }

        /// <summary>The workbook's cell styles, by name.</summary>
        Styles Styles { get; }

        void Save();

        /// <summary>Saves the workbook under the file name, which it takes as its name; the stand-in writes
        /// each sheet's cells and pictures as lines of text.</summary>
        void SaveAs([Optional] object Filename, [Optional] object FileFormat, [Optional] object Password, [Optional] object WriteResPassword,
            [Optional] object ReadOnlyRecommended, [Optional] object CreateBackup, [Optional] object AccessMode,
            [Optional] object ConflictResolution, [Optional] object AddToMru, [Optional] object TextCodepage, [Optional] object TextVisualLayout,
            [Optional] object Local);

        void Activate();
        void Close([Optional] object SaveChanges, [Optional] object Filename, [Optional] object RouteWorkbook);

        bool ReadOnly { get; }

        /// <summary>The stand-in's workbooks are saved in Open XML format (xlOpenXMLWorkbook), in its own lines of text.</summary>
        XlFileFormat FileFormat { get; }

        /// <summary>Writes the workbook to the file as SaveAs does, keeping its own name, path and saved state.</summary>
        void SaveCopyAs([Optional] object Filename);

        /// <summary>The workbook's data connections; the stand-in connects to no data.</summary>
        Connections Connections { get; }

        /// <summary>The properties of the workbook's content type (a MetaProperties); a workbook that is in no
        /// document library has none, and reading them fails, as in Excel.</summary>
        dynamic ContentTypeProperties { get; }

        /// <summary>Removes personal information: notes (xlRDIComments), document properties (xlRDIDocumentProperties), or all.</summary>
        void RemoveDocumentInformation(XlRemoveDocInfoType RemoveDocInfoType);

        /// <summary>The files the workbook links to; the stand-in's workbooks link to none, so null.</summary>
        dynamic LinkSources([Optional] object Type);
        dynamic LinkInfo(string Name, XlLinkInfo LinkInfo, [Optional] object Type, [Optional] object EditionRef);
        void BreakLink(string Name, XlLinkType Type);

        /// <summary>Runs the workbook's Auto_Open (Auto_Close ...) macros; the stand-in's workbooks hold no macros.</summary>
        void RunAutoMacros(XlRunAutoMacro Which);

        CustomViews CustomViews { get; }

        /// <summary>Whether the workbook's structure (its sheets) is protected; the stand-in protects none.</summary>
        bool ProtectStructure { get; }

        /// <summary>A workbook shared for editing by several users; the stand-in's are not.</summary>
        bool MultiUserEditing { get; }

        bool ReadOnlyRecommended { get; set; }

        /// <summary>Opens the workbook read-only or read-write; the stand-in's are always writable.</summary>
        void ChangeFileAccess(XlFileAccess Mode, [Optional] object WritePassword, [Optional] object Notify);

        /// <summary>A colour of the workbook's palette by its index; the stand-in's workbooks keep no palette.</summary>
        dynamic Colors([Optional] object Index);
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
            _name = name;
            SheetList.Add(ActiveSheetObject = new WorksheetClass(this, "Sheet1"));
        }

        internal WorksheetClass ActiveSheetObject { get; private set; }

        private string _name;
        private string _path = "";

        public string Name => _name;

        /// <summary>A workbook that was never saved has no path: its full name is its name.</summary>
        public string FullName => _path.Length == 0 ? _name : System.IO.Path.Combine(_path, _name);

        public Application Application => App;
        public Sheets Worksheets => new SheetsClass(this);
        public Sheets Sheets => new SheetsClass(this);
        public Sheets Charts => new SheetsClass(this, new List<WorksheetClass>());
        public dynamic ActiveSheet => ActiveSheetObject;
        public Names Names => new NamesClass(this, null);
        public dynamic CustomDocumentProperties { get; private set; } = new Microsoft.Office.Core.DocumentPropertiesClass();
        public dynamic BuiltinDocumentProperties { get; private set; } = new Microsoft.Office.Core.DocumentPropertiesClass();
        public Microsoft.Office.Core.CustomXMLParts CustomXMLParts { get; } = new Microsoft.Office.Core.CustomXMLPartsClass();
        public bool Saved { get; set; }
        public string Path => _path;
        public Windows Windows { get; } = new WindowsClass();

        /// <summary>The workbook's window, Application.ActiveWindow while it is active.</summary>
        internal WindowClass Window => _window ?? (_window = new WindowClass(this));
        private WindowClass _window;
        public dynamic Colors([Optional] object Index) => throw A1.Error("The workbook has no colour palette.");
        public Styles Styles { get; } = new StylesClass();
        /// <summary>Whether Workbooks.Open opened it read only.</summary>
        public bool ReadOnly { get; internal set; }
        public XlFileFormat FileFormat => XlFileFormat.xlOpenXMLWorkbook;

        public void SaveCopyAs([Optional] object Filename)
        {
            string file = System.IO.Path.GetFullPath(Convert.ToString(A1.Given(Filename)) ?? throw A1.Error("SaveCopyAs method of Workbook class failed: no file name."));
            System.IO.File.WriteAllLines(file, Lines());
        }
        public Connections Connections => new ConnectionsClass();
        public dynamic ContentTypeProperties => throw A1.Error("The workbook is in no document library: it has no content type properties.");

        public void RemoveDocumentInformation(XlRemoveDocInfoType RemoveDocInfoType)
        {
            bool all = RemoveDocInfoType == XlRemoveDocInfoType.xlRDIAll;
            if (all || RemoveDocInfoType == XlRemoveDocInfoType.xlRDIComments)
                SheetList.ForEach(sheet => sheet.NoteList.Clear());
            if (all || RemoveDocInfoType == XlRemoveDocInfoType.xlRDIDocumentProperties)
            {
                CustomDocumentProperties = new Microsoft.Office.Core.DocumentPropertiesClass();
                BuiltinDocumentProperties = new Microsoft.Office.Core.DocumentPropertiesClass();
            }
            Saved = false;
        }

        public dynamic LinkSources([Optional] object Type) => null;

        public void RunAutoMacros(XlRunAutoMacro Which)
        {
        }

        public bool ProtectStructure => false;
        public bool MultiUserEditing => false;
        public bool ReadOnlyRecommended { get; set; }

        public void ChangeFileAccess(XlFileAccess Mode, [Optional] object WritePassword, [Optional] object Notify)
        {
        }

        private CustomViewsClass _customViews;
        public CustomViews CustomViews => _customViews ?? (_customViews = new CustomViewsClass(this));

        public dynamic LinkInfo(string Name, XlLinkInfo LinkInfo, [Optional] object Type, [Optional] object EditionRef)
        {
            throw A1.Error("The workbook has no link to " + Name + ".");
        }

        public void BreakLink(string Name, XlLinkType Type)
        {
            throw A1.Error("The workbook has no link to " + Name + ".");
        }

        public void Save()
        {
            Saved = true;
        }

        public void SaveAs([Optional] object Filename, [Optional] object FileFormat, [Optional] object Password, [Optional] object WriteResPassword,
            [Optional] object ReadOnlyRecommended, [Optional] object CreateBackup, [Optional] object AccessMode,
            [Optional] object ConflictResolution, [Optional] object AddToMru, [Optional] object TextCodepage, [Optional] object TextVisualLayout,
            [Optional] object Local)
        {
            string file = System.IO.Path.GetFullPath(Convert.ToString(A1.Given(Filename)) ?? throw A1.Error("SaveAs method of Workbook class failed: no file name."));
            System.IO.File.WriteAllLines(file, Lines());
            _path = System.IO.Path.GetDirectoryName(file);
            _name = System.IO.Path.GetFileName(file);
            Saved = true;
        }

        public void Activate()
        {
            App.ActivateBook(this);
        }

        /// <summary>The workbook as the stand-in saves it: a line per cell ("Sheet1!A1", a tab, its formula or value), a line per picture.</summary>
        private List<string> Lines()
        {
            var lines = new List<string>();
            foreach (var sheet in SheetList)
            {
                foreach (var (row, column) in sheet.UsedCells())
                    lines.Add(sheet.Name + "!" + A1.ColumnName(column) + row + "\t" + sheet.Peek(row, column).FormulaText);
                foreach (ShapeClass shape in sheet.ShapeList)
                    lines.Add(sheet.Name + "!" + shape.Name);
            }
            return lines;
        }

        /// <summary>Reads a file that SaveAs wrote: a line per cell ("Sheet1!A1", a tab, what it holds); lines of
        /// pictures ("Sheet1!Picture 1") are passed over, as the stand-in keeps no picture's content. Null for
        /// another kind of file.</summary>
        internal static WorkbookClass TryLoad(ApplicationClass app, string file)
        {
            var book = new WorkbookClass(app, System.IO.Path.GetFileName(file));
            book.SheetList.Clear();
            foreach (string line in System.IO.File.ReadAllLines(file))
            {
                int tab = line.IndexOf('\t');
                string reference = A1.SplitSheet(tab < 0 ? line : line.Substring(0, tab), out string sheetName);
                if (sheetName == null || line.IndexOf('\0') >= 0)
                    return null;
                var sheet = book.FindSheet(sheetName);
                if (sheet == null)
                    book.SheetList.Add(sheet = new WorksheetClass(book, sheetName));
                if (tab >= 0 && A1.TryParseArea(reference, out int row, out int column, out _, out _))
                    sheet.WritableCell(row, column).Enter(line.Substring(tab + 1));
            }
            if (book.SheetList.Count == 0)
                book.SheetList.Add(new WorksheetClass(book, "Sheet1"));
            book.ActiveSheetObject = book.SheetList[0];
            book._path = System.IO.Path.GetDirectoryName(file);
            book.Saved = true;
            return book;
        }

        /// <summary>The workbook under a new name, as one never saved.</summary>
        internal WorkbookClass Renamed(string name)
        {
            _name = name;
            _path = "";
            Saved = false;
            return this;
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
