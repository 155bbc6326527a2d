// Stands in for Office (Excel): the defined names of a workbook or of one worksheet, and the class behind it.
using System;
using System.Collections;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("F5BB75F6-538F-431D-96F5-E286F95E981D"), DefaultMember("Item")]
    public interface Names : IEnumerable
    {
        int Count { get; }

        /// <summary>Defines a name, or points an existing one of the same scope at RefersTo (a range or "=Sheet1!$A$1").</summary>
        Name Add([Optional] object Name, [Optional] object RefersTo, [Optional] object Visible);

        /// <summary>A name by its text or its 1-based position.</summary>
        Name Item([Optional] object Index, [Optional] object IndexLocal, [Optional] object RefersTo);

        /// <summary>As Item, by the name's text.</summary>
        Name _Default([Optional] object Index, [Optional] object IndexLocal, [Optional] object RefersTo);
    }

    /// <summary>A workbook's Names hold all its names, a sheet's Names those defined on the sheet.</summary>
    public class NamesClass : Names
    {
        public Name _Default([Optional] object Index, [Optional] object IndexLocal, [Optional] object RefersTo) => Item(Index, IndexLocal, RefersTo);

        private readonly WorkbookClass _book;
        private readonly WorksheetClass _scope;

        internal NamesClass(WorkbookClass book, WorksheetClass scope)
        {
            _book = book;
            _scope = scope;
        }

        private NameClass[] InScope => _book.NameList.Where(name => _scope == null || name.Scope == _scope).ToArray();

        public int Count => InScope.Length;

        public Name Add([Optional] object Name, [Optional] object RefersTo, [Optional] object Visible)
        {
            string text = Convert.ToString(A1.Given(Name));
            if (string.IsNullOrEmpty(text))
                throw A1.Error("A name needs its text.");
            string name = A1.SplitSheet(text, out string sheetName);
            WorksheetClass scope = sheetName == null ? _scope : _book.FindSheet(sheetName) ?? throw A1.Error("No sheet " + sheetName + ".");
            NameClass defined = _book.NameList.Find(n => n.Scope == scope && n.Matches(name));
            if (defined == null)
                _book.NameList.Add(defined = new NameClass(_book, scope, name));
            defined.RefersTo = RefersTo;
            return defined;
        }

        public Name Item([Optional] object Index, [Optional] object IndexLocal, [Optional] object RefersTo)
        {
            object index = A1.Given(Index) ?? A1.Given(IndexLocal);
            NameClass[] names = InScope;
            NameClass found = index is string text
                ? (_scope == null ? _book.FindName(text, null) : names.FirstOrDefault(n => n.Matches(text)))
                : index != null && A1.ToInt(index, 0) is int position && position >= 1 && position <= names.Length ? names[position - 1]
                : names.FirstOrDefault(n => string.Equals(n.RefersTo, Convert.ToString(A1.Given(RefersTo)), StringComparison.OrdinalIgnoreCase));
            return found ?? throw A1.Error("No name " + (index ?? RefersTo) + ".");
        }

        public IEnumerator GetEnumerator()
        {
            return InScope.GetEnumerator();
        }
    }
}
