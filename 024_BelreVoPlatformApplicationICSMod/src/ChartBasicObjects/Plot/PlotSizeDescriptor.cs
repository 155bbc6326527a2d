/*
 * Describes a plot's size as either a fixed percentage or a share of dynamic sizing. The private
 * constructor leaves the two factories as the only way to build one.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Plot
{
	public class PlotSizeDescriptor
	{
		public bool ParticpatesInDynamicSizing { get { return !_fixedSizePercent.HasValue; } }

		/// <summary>
		/// A dynamic descriptor reports 0 here, so check ParticpatesInDynamicSizing first.
		/// </summary>
		public float FixedSizePercent { get { return _fixedSizePercent ?? default(float); } }

		private readonly float? _fixedSizePercent;

		private PlotSizeDescriptor(float? fixedSizePercent)
		{
			_fixedSizePercent = fixedSizePercent;
		}

		public static PlotSizeDescriptor CreateForDynamicSizing()
		{
			return new PlotSizeDescriptor(null);
		}

		public static PlotSizeDescriptor CreateForFixedSizing(float fixedSizePercent)
		{
			return new PlotSizeDescriptor(fixedSizePercent);
		}
	}
}
