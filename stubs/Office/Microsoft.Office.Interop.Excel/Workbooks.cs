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

        /// <summary>A new, empty workbook with one sheet, made the active one.</summary>
        Workbook Add([Optional] object Template);
    }

    public class WorkbooksClass : Workbooks
    {
        private readonly ApplicationClass _app;
        internal readonly List<WorkbookClass> Books = new List<WorkbookClass>();
        private int _made;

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

        public Workbook Add([Optional] object Template)
        {
            var book = new WorkbookClass(_app, "Book" + ++_made);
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
