/*
 * User control for the actual/estimates colour option, tagged with ActEstColorOptionViewModel; its
 * constructor only loads its XAML.
 */
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions.ActEst
{
	[ViewFor( typeof( ActEstColorOptionViewModel ) )]
	public partial class ActEstColorOption : UserControl
    {
        public ActEstColorOption()
        {
            InitializeComponent();
        }
    }
}
