// Stands in for Office (Excel): a workbook's custom views (Workbook.CustomViews). A view keeps the
// criteria of each sheet's filter (RowColSettings) when it is added; Show puts them back and
// filters the rows again. Print settings are not kept: the stand-in prints nothing.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("88359165-679B-45FA-B383-CA509F865119")]
    public interface CustomViews : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        CustomView this[object ViewName] { get; }

        CustomView Add(string ViewName, [Optional] object PrintSettings, [Optional] object RowColSettings);
    }

    [ComImport, Guid("71968813-956F-4CF5-A9D9-E521E11F14EF")]
    public interface CustomView
    {
        string Name { get; }
        void Show();
        void Delete();
    }

    public class CustomViewsClass : CustomViews
    {
        private readonly WorkbookClass _workbook;
        internal readonly List<CustomViewClass> Views = new List<CustomViewClass>();

        internal CustomViewsClass(WorkbookClass workbook)
        {
            _workbook = workbook;
        }

        public int Count => Views.Count;

        [IndexerName("_Default")]
        public CustomView this[object ViewName] => ViewName is int index
            ? (index >= 1 && index <= Views.Count ? Views[index - 1] : throw A1.Error("No custom view " + index + "."))
            : Views.FirstOrDefault(view => view.Name == (string)ViewName) ?? throw A1.Error("No custom view " + ViewName + ".");

        public IEnumerator GetEnumerator() => Views.ToArray().GetEnumerator();

        public CustomView Add(string ViewName, [Optional] object PrintSettings, [Optional] object RowColSettings)
        {
            Views.RemoveAll(view => view.Name == ViewName);
            // With RowColSettings true or omitted, only each sheet's filter criteria are copied;
            // Excel's view also records hidden rows and columns, which this stub neither keeps nor
            // restores.
            var keepFilters = A1.Given(RowColSettings) == null || (bool)RowColSettings;
            var added = new CustomViewClass(this, ViewName, keepFilters ? _workbook.SheetList : new List<WorksheetClass>());
            Views.Add(added);
            return added;
        }
    }

    public class CustomViewClass : CustomView
    {
        private readonly CustomViewsClass _views;
        private readonly List<KeyValuePair<WorksheetClass, List<FilterClass>>> _filters;

        internal CustomViewClass(CustomViewsClass views, string name, IEnumerable<WorksheetClass> sheets)
        {
            _views = views;
            Name = name;
            _filters = sheets.Where(sheet => sheet.Filter != null)
                .Select(sheet => new KeyValuePair<WorksheetClass, List<FilterClass>>(sheet, sheet.Filter.Filters.Cast<FilterClass>()
                    .Select(filter => new FilterClass { On = filter.On, Criteria1 = filter.Criteria1, Criteria2 = filter.Criteria2, Operator = filter.Operator }).ToList()))
                .ToList();
        }

        public string Name { get; }

        /// <summary>
        /// Show here only reapplies the kept filters; Excel's Show also brings back the window
        /// settings and hidden rows and columns saved with the view.
        /// </summary>
        public void Show()
        {
            foreach (var sheetFilters in _filters.Where(pair => pair.Key.Filter != null))
            {
                for (int i = 0; i < sheetFilters.Value.Count && i < sheetFilters.Key.Filter.Count; i++)
                {
                    var kept = sheetFilters.Value[i];
                    var filter = (FilterClass)sheetFilters.Key.Filter[i + 1];
                    filter.On = kept.On;
                    filter.Criteria1 = kept.Criteria1;
                    filter.Criteria2 = kept.Criteria2;
                    filter.Operator = kept.Operator;
                }
                sheetFilters.Key.Filter.Apply();
            }
        }

        public void Delete()
        {
            _views.Views.Remove(this);
        }
    }
}
