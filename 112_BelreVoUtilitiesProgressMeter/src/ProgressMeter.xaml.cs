/*
 * Code-behind for the ProgressMeter window, which only loads its markup.
 */
namespace BelreVo.Utilities.ProgressMeter
{
	public partial class ProgressMeter
	{
		public ProgressMeter()
		{
			InitializeComponent();
		}
	}
}
