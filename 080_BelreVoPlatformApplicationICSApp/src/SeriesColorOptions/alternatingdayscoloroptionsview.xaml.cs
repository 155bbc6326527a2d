/*
 * Code-behind for the WPF user control marked with ViewFor for
 * AlternatingDaysColorOptionsViewModel; it adds no logic beyond loading its markup.
 */
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
    /// <summary>
    /// Interaction logic for AlternatingDaysColorOptionsView.xaml
    /// </summary>
    [ViewFor(typeof(AlternatingDaysColorOptionsViewModel))]
    public partial class AlternatingDaysColorOptionsView : UserControl
    {
        /// <summary>
        /// InitializeComponent loads the control's XAML and must run before named elements are
        /// used.
        /// </summary>
        public AlternatingDaysColorOptionsView()
        {
            InitializeComponent();
        }
    }
}
