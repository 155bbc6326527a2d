/*
 * Forwards each intraday request and result step to a set of requestables through the FQL group of
 * the shared DataRequestGroup, and always reports success with an empty transformation list.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    // YieldCurveIntradayPreparationWrapper forwards intraday update requests to its requestables
    // and adds no transformations of its own.
    public class YieldCurveIntradayPreparationWrapper : IntradayPreparationWrapper
    {
        private readonly IEnumerable<IRequestable> _requestables;
        /// <summary>
        /// The base receives an empty transformation list because this source defines no
        /// transformations of its own.
        /// </summary>
        public YieldCurveIntradayPreparationWrapper(DataItemDefinition dataItem, string ticker, IEnumerable<IRequestable> requestables)
            : base(dataItem, ticker, Enumerable.Empty<IIntradayTransformation>().ToList())
        {
            _requestables = requestables;
        }

        public override void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp, string oldDateFormula, string parsedDateFormula)
        {
            // The date formulas are not used; each requestable queues its own requests on
            // fqlRequests.FqlGroup, so RequestUpdate has to run before ProcessUpdate reads that
            // same group.
            _requestables.ForEach(x => x.RequestUpdate(fqlRequests.FqlGroup, dsp));
        }

        public override bool ProcessUpdate(DataRequestGroup fqlRequests, DataPoint last, out List<IIntradayTransformation> trans)
        {
            // The last data point is not consulted, and this method returns true whatever the
            // requestables find.
            _requestables.ForEach(x => x.ProcessUpdate(fqlRequests.FqlGroup));
            trans = Enumerable.Empty<IIntradayTransformation>().ToList();
            return true;
        }

        public override bool CaresAboutFql()
        {
            return false;
        }
    }
}
