/*
 * Code-behind for the WPF user control marked with ViewFor for AutoOrSolidColorOptionsViewModel;
 * it only loads its markup.
 */
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
    /// <summary>
    ///     Interaction logic for AutoOrSolidColorOptionsView.xaml
    /// </summary>
    [ViewFor(typeof (AutoOrSolidColorOptionsViewModel))]
    public partial class AutoOrSolidColorOptionsView : UserControl
    {
        /// <summary>
        /// InitializeComponent loads the control's XAML and must run before named elements are
        /// used.
        /// </summary>
        public AutoOrSolidColorOptionsView()
        {
            InitializeComponent();
        }
    }
}
