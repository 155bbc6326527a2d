// Stands in for Office (Excel): the application's open workbooks, and the class behind it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("B3FBCD4A-0D9F-435F-A00E-F21278355C3A")]
    public interface Workbooks : IEnumerable
    {
        int Count { get; }

        /// <summary>A workbook by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        Workbook this[object Index] { get; }

        Workbook Item(object Index);

        /// <summary>A new workbook with one sheet, made the active one; from a template file, it is named
        /// after the template ("Report1" of Report.xlsx), as Excel names it, and holds the template's sheets
        /// when the stand-in saved it (see Open).</summary>
        Workbook Add([Optional] object Template);

        /// <summary>Opens a workbook file that the stand-in saved (SaveAs: a line per cell, "Sheet1!A1", a tab,
        /// its value or formula), made the active one; the file's name is the workbook's. A workbook already open
        /// under that name is activated. Other files are refused.</summary>
        Workbook Open(string Filename, [Optional] object UpdateLinks, [Optional] object ReadOnly, [Optional] object Format,
            [Optional] object Password, [Optional] object WriteResPassword, [Optional] object IgnoreReadOnlyRecommended,
            [Optional] object Origin, [Optional] object Delimiter, [Optional] object Editable, [Optional] object Notify,
            [Optional] object Converter, [Optional] object AddToMru, [Optional] object Local, [Optional] object CorruptLoad);
    }

    public class WorkbooksClass : Workbooks
    {
        private readonly ApplicationClass _app;
        internal readonly List<WorkbookClass> Books = new List<WorkbookClass>();
        private int _made;
        private readonly Dictionary<string, int> _madeFromTemplate = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        internal WorkbooksClass(ApplicationClass app)
        {
            _app = app;
        }

        public int Count => Books.Count;

        [IndexerName("_Default")]
        public Workbook this[object Index]
        {
            get
            {
                object index = A1.Given(Index);
                WorkbookClass book = index is string name
                    ? Books.Find(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
                    : A1.ToInt(index, 0) is int position && position >= 1 && position <= Count ? Books[position - 1] : null;
                return book ?? throw A1.Error("No workbook " + index + ".");
            }
        }

        public Workbook Item(object Index) => this[Index];

        public Workbook Add([Optional] object Template)
        {
            string name = "Book" + ++_made;
            if (A1.Given(Template) is string template)
            {
                if (!System.IO.File.Exists(template))
                    throw A1.Error("Sorry, we couldn't find " + template + ".");
                string stem = System.IO.Path.GetFileNameWithoutExtension(template.Replace('\\', '/'));
                _madeFromTemplate.TryGetValue(stem, out int made);
                name = stem + (_madeFromTemplate[stem] = made + 1);
                _made--;
            }
            var book = A1.Given(Template) is string file && WorkbookClass.TryLoad(_app, file) is WorkbookClass loaded
                ? loaded.Renamed(name)
                : new WorkbookClass(_app, name);
            Books.Add(book);
            book.Activate();
            return book;
        }

        public Workbook Open(string Filename, [Optional] object UpdateLinks, [Optional] object ReadOnly, [Optional] object Format,
            [Optional] object Password, [Optional] object WriteResPassword, [Optional] object IgnoreReadOnlyRecommended,
            [Optional] object Origin, [Optional] object Delimiter, [Optional] object Editable, [Optional] object Notify,
            [Optional] object Converter, [Optional] object AddToMru, [Optional] object Local, [Optional] object CorruptLoad)
        {
            string file = System.IO.Path.GetFullPath(Filename ?? "");
            if (!System.IO.File.Exists(file))
                throw A1.Error("Sorry, we couldn't find " + Filename + ".");
            string name = System.IO.Path.GetFileName(file);
            var open = Books.Find(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase));
            if (open != null)
            {
                open.Activate();
                return open;
            }
            var book = WorkbookClass.TryLoad(_app, file) ?? throw A1.Error("The file format or file extension of " + name + " is not valid.");
            book.ReadOnly = A1.ToBool(ReadOnly, false);
            Books.Add(book);
            book.Activate();
            return book;
        }

        public IEnumerator GetEnumerator()
        {
            return Books.ToArray().GetEnumerator();
        }
    }
}
