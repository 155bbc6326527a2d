/*
 * User control for the up/down colour option, tagged with UpDownColorOptionViewModel; its
 * constructor only loads its XAML.
 */
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
	[ViewFor( typeof( UpDownColorOptionViewModel ) )]
	public partial class UpDownColorOptionView : UserControl
	{
		public UpDownColorOptionView()
        {
            InitializeComponent();
        }
    }
}
