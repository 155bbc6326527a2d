// Stands in for Office (Excel): a workbook's sheets (Workbook.Worksheets and Workbook.Sheets, a window's SelectedSheets), and the class behind it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("238FAF29-16FC-4C78-831B-9A61B0152CB5")]
    public interface Sheets : IEnumerable
    {
        int Count { get; }

        /// <summary>A sheet by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        dynamic this[object Index] { get; }

        /// <summary>A sheet by its 1-based position or its name.</summary>
        dynamic Item(object Index);

        /// <summary>Adds Count new sheets before Before, after After, or before the active sheet, and activates the last.</summary>
        dynamic Add([Optional] object Before, [Optional] object After, [Optional] object Count, [Optional] object Type);

        /// <summary>Selects the sheets; the stand-in selects one sheet at a time, the first of them.</summary>
        void Select([Optional] object Replace);
    }

    public class SheetsClass : Sheets
    {
        private readonly WorkbookClass _book;
        private readonly List<WorksheetClass> _sheets;

        /// <summary>The workbook's sheets, or those given (a window's selected sheets, as they were when asked).</summary>
        internal SheetsClass(WorkbookClass book, List<WorksheetClass> sheets = null)
        {
            _book = book;
            _sheets = sheets;
        }

        private List<WorksheetClass> List => _sheets ?? _book.SheetList;

        public int Count => List.Count;

        [IndexerName("_Default")]
        public dynamic this[object Index]
        {
            get
            {
                object index = A1.Given(Index);
                WorksheetClass sheet = index is string name
                    ? _book.FindSheet(name)
                    : A1.ToInt(index, 0) is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return sheet ?? throw A1.Error("No sheet " + index + ".");
            }
        }

        public dynamic Item(object Index) => this[Index];

        public dynamic Add([Optional] object Before, [Optional] object After, [Optional] object Count, [Optional] object Type)
        {
            int position = A1.Given(Before) is WorksheetClass before ? before.Index - 1
                : A1.Given(After) is WorksheetClass after ? after.Index
                : _book.ActiveSheetObject.Index - 1;
            WorksheetClass added = null;
            for (int i = 0; i < A1.ToInt(Count, 1); i++)
            {
                int number = 1;
                while (_book.FindSheet("Sheet" + number) != null)
                    number++;
                added = new WorksheetClass(_book, "Sheet" + number);
                _book.SheetList.Insert(position++, added);
                _book.App.OnWorkbookNewSheet(_book, added);
            }
            added?.Activate();
            return added;
        }

        public void Select([Optional] object Replace)
        {
            if (List.Count > 0)
                List[0].Activate();
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
