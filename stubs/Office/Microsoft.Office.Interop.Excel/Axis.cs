// Stands in for Office (Excel): an axis of a chart. The stand-in makes no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("C4625AD0-12D9-483B-B0CF-780AD4EE77E2")]
    public interface Axis
    {
        dynamic HasTitle { get; set; }
        dynamic HasMajorGridlines { get; set; }
        dynamic HasMinorGridlines { get; set; }
        dynamic MajorTickMark { get; set; }
        dynamic MinorTickMark { get; set; }
        dynamic MajorUnit { get; set; }
        dynamic MinorUnit { get; set; }
        dynamic MinimumScale { get; set; }
        dynamic MaximumScale { get; set; }
        dynamic ReversePlotOrder { get; set; }
        dynamic TickLabelPosition { get; set; }
        dynamic Crosses { get; set; }
        dynamic CrossesAt { get; set; }
        dynamic ScaleType { get; set; }
        dynamic DisplayUnit { get; set; }
        dynamic HasDisplayUnitLabel { get; set; }
        dynamic CategoryType { get; set; }
        dynamic TickLabelSpacing { get; set; }
        dynamic TickMarkSpacing { get; set; }
        dynamic BaseUnit { get; set; }
        dynamic TickLabels { get; }
        dynamic Border { get; }
        dynamic MajorGridlines { get; }
        dynamic MinorGridlines { get; }

        /// <summary>Position and size in points, within the chart area.</summary>
        dynamic Left { get; }
        dynamic Top { get; }
        dynamic Width { get; }
        dynamic Height { get; }

        /// <summary>Selects the axis.</summary>
        dynamic Select();
    }
}
