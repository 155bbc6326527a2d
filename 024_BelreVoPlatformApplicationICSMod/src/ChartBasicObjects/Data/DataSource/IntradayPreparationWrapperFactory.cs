using System.Collections.Generic;

using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    /// <summary>
    /// This is a static factory that returns the appropriate wrapper for the type of data item for intraday.
    /// Important: Whenever you do a change to the code in this file, you should run "Model :: Core :: Serie Decorators" and
    /// "Model :: Core :: Charts and Data Serie Integration" integration tests (Or check that the required tests in said fixtures 
    /// are green), because this class influence the behavior of a serie decorators. If behavior is deliberately changed, 
    /// make sure the tests scripts are correctly updated accordingly.
    /// </summary>
    public static class IntradayPreparationWrapperFactory
    {
        /// <summary>
        /// Create the corresponding intraday wrapper and the corresponding preparation for the calcuation based on the data item.
        /// </summary>
        /// <param name="dataItem">The data item.</param>
        /// <param name="ticker">The ticker.</param>
        /// <param name="trans">The trans.</param>
        /// <param name="requestables">The requestables.</param>
        /// <returns></returns>
        public static IntradayPreparationWrapper Create(DataItemDefinition dataItem, string ticker, IEnumerable<IIntradayTransformation> trans,
            IEnumerable<IRequestable> requestables)
        {
            // An exact, case-sensitive id match selects the yield curve wrapper, which takes the
            // requestables and ignores the transformations. Every other item gets the end-of-day
            // wrapper, which takes the transformations and ignores the requestables.
            if (dataItem.DataItemId == "yieldcurve(2.0)")
            {
                return new YieldCurveIntradayPreparationWrapper(dataItem, ticker, requestables);
            }

            return new EndOfDayIntradayPreparationWrapper(dataItem, ticker, trans);
        }
    }
}
