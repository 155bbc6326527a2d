/*
 * Serves the chart listing request. It resolves a presentation from the optional reference,
 * falling back to the active one. It copies the caller's slide and shape filters and detail level
 * into the options type that PresentationChartHandler takes, and returns that handler's chart list
 * unchanged. The locator is the only state held, and it is fixed at construction.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.PowerPoint;
using System;
using System.Collections.Generic;
using GetChartsOptions = BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.GetChartsOptions;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Charting
{
    internal class GetChartsPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IPresentationByRefLocator _locator;

        /// <inheritdoc />
        public string Name => "presentation.charting.getCharts";

        public GetChartsPrimitiveHandler(IPresentationByRefLocator locator)
        {
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        /// <summary>
        /// Options may be null. Every read goes through ?., so a null argument acts like an empty
        /// one: the active presentation is used and null filters are passed on.
        /// </summary>
        public List<ChartInfo> Invoke(GetChartsOptions options = null)
        {
            var presentation = _locator.FindByRefOrActive(options?.PresentationRef);

            // Null slide ids or shape refs pass through unchanged, and the detail level defaults
            // to Summary when the caller omits it.
            var o = new GetPresentationChartsOptions()
            {
                SlideIds = options?.SlideIds,
                ShapeRefs = options?.ShapeRefs,
                Detail = options?.Detail ?? Utilities.Office.OiRemote.Charting.ChartDetailLevel.Summary
            };

            return PresentationChartHandler.GetCharts(presentation, o);
        }
    }
}
