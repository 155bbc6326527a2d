/*
 * Creates the Unicode chart COM class and passes it to the base class before InitializeHost runs.
 * That order matters because InitializeHost chooses its rendering path from the chart.
 */
using System.ComponentModel;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.WelleDor
{
    [Browsable(true), EditorBrowsable(EditorBrowsableState.Always)]
    [WelleDorDesignImage("pbf_unicode.bmp")]
    public sealed partial class WelleDorUnicode : WelleDorBase
    {
        public WelleDorUnicode()
        {
            if (!DesignerProperties.GetIsInDesignMode(this))
            {
                InitializeChart(new BelreVo.Interop.WelleDorUnicode.WelleDorClass());
            }

            InitializeHost();
        }
    }
}
