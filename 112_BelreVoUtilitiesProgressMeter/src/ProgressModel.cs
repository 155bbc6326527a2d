/*
 * Plain mutable state behind the view model; Warnings is created here, so it starts non-null.
 */
namespace BelreVo.Utilities.ProgressMeter
{
	public class ProgressModel
	{
		public string Title;
		public string Status;
		public double Progress;
		public bool Indeterminate;
		public WarningModel Warnings;
		public bool Cancelable;

		public ProgressModel()
		{
			Warnings = new WarningModel();
		}
	}
}
