// Stands in for Office (Excel): the charts embedded on a sheet, and the class behind it.
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("EDCF68F7-A7AF-4F50-8D17-9CC5B17A2015")]
    public interface ChartObjects : IEnumerable
    {
        int Count { get; }

        /// <summary>A new chart object ("Chart n") at Left and Top, of Width and Height (points).</summary>
        ChartObject Add(double Left, double Top, double Width, double Height);

        /// <summary>A chart object by its 1-based index or its name.</summary>
        ChartObject Item(object Index);
    }

    public class ChartObjectsClass : ChartObjects
    {
        private readonly WorksheetClass _sheet;

        internal ChartObjectsClass(WorksheetClass sheet)
        {
            _sheet = sheet;
        }

        private ChartObjectClass[] All => _sheet.ShapeList.Where(s => s.ChartHolder != null).Select(s => s.ChartHolder).ToArray();

        public int Count => All.Length;

        public ChartObject Add(double Left, double Top, double Width, double Height)
        {
            var holder = new ShapesClass(_sheet).Place(Microsoft.Office.Core.MsoShapeType.msoChart, "Chart", (float)Left, (float)Top, (float)Width, (float)Height);
            holder.ChartHolder = new ChartObjectClass(holder);
            return holder.ChartHolder;
        }

        public ChartObject Item(object Index)
        {
            object index = A1.Given(Index);
            var charts = All;
            ChartObjectClass chart = index is string name
                ? charts.FirstOrDefault(c => c.Name == name)
                : A1.ToInt(index, 0) is int position && position >= 1 && position <= charts.Length ? charts[position - 1] : null;
            return chart ?? throw A1.Error("Unable to get the ChartObjects property: the sheet has no chart " + Index + ".");
        }

        public IEnumerator GetEnumerator() => All.GetEnumerator();
    }
}
