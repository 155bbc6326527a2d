/*
 * Adds a references pane after the panes the base manager supplies for a chart, and is exported to
 * MEF as the single shared IPaneManager. Each references pane gets a view model built from the
 * injected ReferenceEngine and its chart.
 */
using BelreVo.Platform.Application.ICS.Application.Panes;
using BelreVo.Platform.Application.ICS.Coi.Panes.References;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Coi.Panes
{
	[Export(typeof(IPaneManager)), PartCreationPolicy(CreationPolicy.Shared)]
	public class OfficePaneManager : PaneManager
	{
		/// <summary>
		/// ReferenceParameterController sends this same string as a literal when it asks for the
		/// pane to be shown, so the two values must stay equal.
		/// </summary>
		public const String ReferencesPaneId = "Pane.References";
		private readonly ReferenceEngine _refEngine;

		[ImportingConstructor]
		public OfficePaneManager(ReferenceEngine refEngine) {
			Contract.Requires(refEngine != null);
			_refEngine = refEngine;
		}

        protected override IEnumerable<PaneInfo> GetPanes(ChartProxy chart) {
			return base.GetPanes(chart).Append(GetReferencesPane(chart));
		}

		protected virtual PaneInfo GetReferencesPane(ChartProxy chart) {
			return new PaneInfo(ReferencesPaneId, new ReferencesPaneViewModel(Services, _refEngine, chart));
		}

	}
}
