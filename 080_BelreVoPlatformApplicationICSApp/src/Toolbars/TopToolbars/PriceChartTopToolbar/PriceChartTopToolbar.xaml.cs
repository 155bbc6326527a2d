/*
 * Code-behind for the price chart top toolbar view; the constructor only loads the XAML-defined
 * component tree through InitializeComponent, with no further logic.
 */
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.PriceChartTopToolbar
{
    /// <summary>
    /// Interaction logic for PriceChartTopToolbar.xaml
    /// </summary>
    public partial class PriceChartTopToolbar
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(PriceChartTopToolbar));

        public PriceChartTopToolbar()
        {
            InitializeComponent();
        }
    }
}
