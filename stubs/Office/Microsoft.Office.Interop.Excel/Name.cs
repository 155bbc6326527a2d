// Stands in for Office (Excel): one defined name, and the class behind it.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("0A8DE660-917D-4775-9DD3-4F465D570451")]
    public interface Name
    {
        /// <summary>The name's text; a sheet's own name reads "Sheet1!Name".</summary>
        string Name { get; }

        /// <summary>What the name stands for, as a formula: "=Sheet1!$A$1".</summary>
        dynamic RefersTo { get; set; }

        Range RefersToRange { get; }
        string Value { get; }
        void Delete();

        /// <summary>The sheet the name is defined on, or the workbook for its own names.</summary>
        dynamic Parent { get; }

        bool Visible { get; set; }

        /// <summary>The name and its formula in the user's language: the stand-in's one language.</summary>
        string NameLocal { get; }
        dynamic RefersToLocal { get; set; }
    }

    public class NameClass : Name
    {
        private readonly WorkbookClass _book;
        private readonly string _name;
        private string _refersTo = "";

        internal NameClass(WorkbookClass book, WorksheetClass scope, string name)
        {
            _book = book;
            Scope = scope;
            _name = name;
        }

        /// <summary>The sheet the name is defined on; null for the workbook's own names.</summary>
        internal WorksheetClass Scope { get; }

        internal bool Matches(string name) => string.Equals(_name, name, StringComparison.OrdinalIgnoreCase);

        public string Name => Scope == null ? _name : A1.QuoteSheet(Scope.Name) + "!" + _name;
        public dynamic Parent => (object)Scope ?? _book;
        public bool Visible { get; set; } = true;
        public string NameLocal => Name;

        public dynamic RefersToLocal
        {
            get => RefersTo;
            set => RefersTo = value;
        }

        public dynamic RefersTo
        {
            get => _refersTo;
            set
            {
                object target = A1.Given(value);
                if (target is RangeClass range)
                    _refersTo = "=" + A1.QuoteSheet(range.Sheet.Name) + "!" + range.get_Address();
                else
                {
                    string text = Convert.ToString(target) ?? "";
                    _refersTo = text.StartsWith("=") ? text : "=" + text;
                }
            }
        }

        /// <summary>The range the name refers to; a name that refers to anything else has none, as in Excel.</summary>
        public Range RefersToRange
        {
            get
            {
                string reference = A1.SplitSheet(_refersTo.Substring(1), out string sheetName);
                WorksheetClass sheet = sheetName == null ? Scope : _book.FindSheet(sheetName);
                if (sheet == null || !A1.TryParseArea(reference, out int row1, out int column1, out int row2, out int column2))
                    throw A1.Error("The name " + Name + " refers to no range.");
                return new RangeClass(sheet, row1, column1, row2, column2);
            }
        }

        public string Value => _refersTo;

        public void Delete()
        {
            _book.NameList.Remove(this);
        }
    }
}
