/*
 * Item options for a series group. Its initial settings are read from the group's first series,
 * and applying writes the same settings to every series in the group concurrently. Colour and draw
 * style options are turned off.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions {
	public class SeriesGroupItemOptionsViewModel : SeriesBaseItemOptionsViewModel {
		public SeriesGroupProxy Group
		{
			get
			{
				return (SeriesGroupProxy)base.Model;
			}
		}

		public override bool SupportsColorOptions
		{
			get
			{
				return false;
			}
		}

		public SeriesGroupItemOptionsViewModel(IServiceProvider services, SeriesGroupProxy group, ChartProxy chart)
			: base(services, group, chart)
		{
			// First throws if the group has no series.
			base.InitializeFrom(this.Group.Series.First<SeriesProxy>());
			base.SupportsDrawStyle = false;
		}

		public override Task ApplyAsync()
		{
			// Completes when every per-series apply is done, and faults if any one of them faults.
			return Task.WhenAll((from s in this.Group.Series
			select this.ApplyToAsync(s)).ToArray<Task>());
		}
	}
}
