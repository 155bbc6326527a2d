// Stands in for Office (Excel): a chart, embedded or on its own sheet, and the class behind an embedded one. The
// stand-in draws no chart: it keeps the chart's kind and flags; its parts (title, legend, areas, axes, series) are none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("1D66D3C4-4A8D-4D92-89C3-BDF11E43F7B9")]
    public interface Chart : _Chart
    {
        string Name { get; set; }

        /// <summary>Writes a picture of the chart to a file.</summary>
        bool Export(string Filename, [Optional] object FilterName, [Optional] object Interactive);

        int Index { get; }
        XlChartType ChartType { get; set; }
        bool HasTitle { get; set; }
        dynamic ChartTitle { get; }
        bool HasLegend { get; set; }
        dynamic Legend { get; }
        bool PlotVisibleOnly { get; set; }
        bool ProtectContents { get; }
        dynamic Visible { get; set; }
        bool ShowAllFieldButtons { get; set; }
        bool ShowAxisFieldButtons { get; set; }
        bool ShowLegendFieldButtons { get; set; }
        bool ShowReportFilterFieldButtons { get; set; }
        bool ShowValueFieldButtons { get; set; }

        PageSetup PageSetup { get; }

        /// <summary>The chart's sheet's workbook, or the ChartObject that holds it on a worksheet.</summary>
        dynamic Parent { get; }

        /// <summary>The chart's area (its Border).</summary>
        dynamic ChartArea { get; }

        /// <summary>The area the series are drawn in (its Inside Left, Top, Width and Height).</summary>
        dynamic PlotArea { get; }

        void Activate();

        /// <summary>The drawing objects on the chart.</summary>
        Shapes Shapes { get; }

        /// <summary>An axis (an Axis) by its type and group, or the axes.</summary>
        dynamic Axes([Optional] object Type, XlAxisGroup AxisGroup = XlAxisGroup.xlPrimary);
    }

    /// <summary>The chart's own members, which Chart extends.</summary>
    [ComImport, Guid("E5A03696-C382-4F71-94DB-397C6B768A66")]
    public interface _Chart
    {
        /// <summary>The chart's series (a SeriesCollection), or one by its 1-based index.</summary>
        dynamic SeriesCollection([Optional] object Index);
    }

    public class ChartClass : Chart
    {
        private readonly ChartObjectClass _holder;

        internal ChartClass(ChartObjectClass holder)
        {
            _holder = holder;
        }

        private static System.Exception NoPart(string part) => A1.Error("Unable to get the " + part + " property: the stand-in draws no chart's parts.");

        public string Name { get => _holder.Holder.Sheet.Name + " " + _holder.Name; set => _holder.Name = value; }

        /// <summary>Writes a plain picture of the chart's size (a pixel a point), in the format the FilterName
        /// ("PNG", "GIF", "JPG", "BMP") or else the file's extension names.</summary>
        public bool Export(string Filename, [Optional] object FilterName, [Optional] object Interactive)
        {
            string filter = (A1.Given(FilterName) as string ?? System.IO.Path.GetExtension(Filename).TrimStart('.')).ToUpperInvariant();
            var format = filter == "GIF" ? System.Drawing.Imaging.ImageFormat.Gif
                       : filter == "JPG" || filter == "JPEG" ? System.Drawing.Imaging.ImageFormat.Jpeg
                       : filter == "BMP" ? System.Drawing.Imaging.ImageFormat.Bmp
                       : System.Drawing.Imaging.ImageFormat.Png;
            using (var picture = Microsoft.Office.Core.PictureClipboard.Picture(_holder.Width, _holder.Height))
                picture.Save(Filename, format);
            return true;
        }

        public int Index => _holder.Index;
        public XlChartType ChartType { get; set; } = XlChartType.xlColumnClustered;
        public bool HasTitle { get; set; }
        public dynamic ChartTitle => throw NoPart("ChartTitle");
        public bool HasLegend { get; set; } = true;
        public dynamic Legend => throw NoPart("Legend");
        public bool PlotVisibleOnly { get; set; } = true;
        public bool ProtectContents => false;
        public dynamic Visible { get; set; } = XlSheetVisibility.xlSheetVisible;
        public bool ShowAllFieldButtons { get; set; }
        public bool ShowAxisFieldButtons { get; set; }
        public bool ShowLegendFieldButtons { get; set; }
        public bool ShowReportFilterFieldButtons { get; set; }
        public bool ShowValueFieldButtons { get; set; }
        public PageSetup PageSetup { get; } = new PageSetupClass();
        public dynamic Parent => _holder;
        public dynamic ChartArea => throw NoPart("ChartArea");
        public dynamic PlotArea => throw NoPart("PlotArea");
        public void Activate() => _holder.Activate();
        public Shapes Shapes => throw NoPart("Shapes");
        public dynamic Axes([Optional] object Type, XlAxisGroup AxisGroup = XlAxisGroup.xlPrimary) => throw NoPart("Axes");
        public dynamic SeriesCollection([Optional] object Index) =>
            A1.Given(Index) == null ? new SeriesCollectionClass() : throw NoPart("SeriesCollection");
    }
}
