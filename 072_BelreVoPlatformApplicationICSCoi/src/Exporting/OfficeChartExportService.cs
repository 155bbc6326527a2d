/*
 * Exports the active chart and is registered with MEF as the IChartExportService. It extends the
 * base preparation so that the exported document also carries the reference binder's saved state
 * alongside the chart.
 */
using BelreVo.Platform.Application.ICS.Application.Exporting;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using System;
using System.ComponentModel.Composition;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Coi.Exporting
{
  [Export(typeof(IChartExportService))]
  class OfficeChartExportService : ChartExportService
  {
    private readonly IServiceProvider _services;

    [ImportingConstructor]
    public OfficeChartExportService([UIServices] IServiceProvider services)
      : base(services)
    {
      _services = services;
    }

    protected override Task<ActiveChartDocument> PrepareActiveChartDocumentAsync()
    {
      var coordinator = _services.GetServiceOrThrow<ICoordinator>();
      var refEngine = _services.GetServiceOrThrow<ReferenceEngine>();

      var baseTask = base.PrepareActiveChartDocumentAsync();

      // The projection keeps the base document's chart and styleset and adds the binder's
      // serialized state. OnlyOnRanToCompletion limits it to a base task that finished without
      // fault or cancellation.
      return coordinator.ContinueOnUI(baseTask, 
        doc => new ActiveChartDocument(doc.Chart, doc.Styleset, refEngine.Binder.Save()),
        TaskContinuationOptions.OnlyOnRanToCompletion);
    }
  }
}
