// Stands in for Office (Excel): a chart embedded on a sheet, and the class behind it. The stand-in draws no
// chart: a chart object is a shape of the sheet (its name, place and size) that holds a Chart.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("F5B48BF9-F2CC-488B-B459-56E4BA7C128C")]
    public interface ChartObject
    {
        string Name { get; set; }
        int Index { get; }
        Chart Chart { get; }
        ShapeRange ShapeRange { get; }

        /// <summary>Size in points on the sheet.</summary>
        double Width { get; set; }
        double Height { get; set; }
        object Delete();
        void Activate();

        /// <summary>Selects the chart object: it is the selection and its chart the active chart.</summary>
        object Select([Optional] object Replace);

        /// <summary>Puts a picture of the chart on the clipboard.</summary>
        object CopyPicture(XlPictureAppearance Appearance = XlPictureAppearance.xlScreen, XlCopyPictureFormat Format = XlCopyPictureFormat.xlPicture);

        /// <summary>The worksheet.</summary>
        dynamic Parent { get; }
    }

    public class ChartObjectClass : ChartObject
    {
        internal readonly ShapeClass Holder;

        internal ChartObjectClass(ShapeClass holder)
        {
            Holder = holder;
            Chart = new ChartClass(this);
        }

        public string Name { get => Holder.Name; set => Holder.Name = value; }
        public int Index => Holder.Sheet.ShapeList.FindAll(s => s.ChartHolder != null).IndexOf(Holder) + 1;
        public Chart Chart { get; }
        public ShapeRange ShapeRange => new ShapeRangeClass(Holder);
        public double Width { get => Holder.Width; set => Holder.Width = (float)value; }
        public double Height { get => Holder.Height; set => Holder.Height = (float)value; }
        public dynamic Parent => Holder.Sheet;

        public object Delete()
        {
            if (Holder.Sheet.SelectedChart == this)
                Holder.Sheet.SelectedChart = null;
            Holder.Sheet.ShapeList.Remove(Holder);
            return true;
        }

        public void Activate() => Select();

        public object Select([Optional] object Replace)
        {
            Holder.Select(Replace);
            return true;
        }

        public object CopyPicture(XlPictureAppearance Appearance = XlPictureAppearance.xlScreen, XlCopyPictureFormat Format = XlCopyPictureFormat.xlPicture)
            => Holder.CopyPicture(Appearance, Format);
    }
}
