/*
 * Chooses how the plot list is built from application state and hands the work to one of three
 * generators: sequential, add-or-replace or econ. The choice comes from ADD_SERIES_TYPE when that
 * key exists, otherwise from the ADDSERIES or REPLACESERIES keys, otherwise from a trial run of
 * the sequential extraction. That trial result is discarded, so in the sequential case the
 * extraction runs twice.
 */
namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;
    using BelreVo.Platform.ApplicationInterface;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Utilities.Atlas;
    using BelreVo.Platform.Application.ICS.Model.SYVAREL;
    using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;

    /// <summary>
    /// Provide mechanism for extracting different types of plot content
    /// </summary>
    public static class PlotContentListGenerator
    {
        /// <summary>
        /// The add series type key
        /// </summary>
        public const string AddSeriesTypeKey = "ADD_SERIES_TYPE";

        /// <summary>
        /// Extracts the plot content content.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <returns>The extracted plot content list.</returns>
        public static IEnumerable<PlotContent> ExtractPlotContentContent(IApplicationState state)
        {
            Contract.Requires(state != null);

            var addSeriesType = GetAddSeriesType(state);

            IEnumerable<PlotContent> plots;
            switch (addSeriesType)
            {
                case AddSeriesType.SequentialSeriesType:
                    plots = SequentialPlotContentListGenerator.ExtractPlotContentContent(state);
                    break;
                case AddSeriesType.AddOrReplaceSeriesType:
                    plots = AddOrReplaceSeriesPlotContentListGenerator.ExtractPlotContentContent(state);
                    break;
                case AddSeriesType.EconSeriesType:
                    plots = EconSeriesPlotContentListGenerator.ExtractPlotContentList(state);
                    break;
                default:
                    // Reached only for an AddSeriesType value other than these three; the error
                    // reports it by its description.
                    throw new SyvarelException(string.Format("Unknown AddSeriesType {0}", addSeriesType.GetDescription()));
            }

            return plots;
        }

        /// <summary>
        /// Gets the type of the add series.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <returns>The extracted add series type.</returns>
        /// <exception cref="SyvarelException">
        /// Invalid AddSeriesType: {0};
        /// </exception>
        private static AddSeriesType GetAddSeriesType(IApplicationState state)
        {
            string addSeriesysIdTypeARG;

            if (state.Read(AddSeriesTypeKey, out addSeriesysIdTypeARG))
            {
                // The value is upper-cased before it is matched against enum descriptions, so
                // lower-case input is accepted. Text that matches no description throws instead of
                // falling back to inference.
                addSeriesysIdTypeARG = addSeriesysIdTypeARG.ToUpper(CultureInfo.InvariantCulture);
                AddSeriesType type;
                if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(AddSeriesType), addSeriesysIdTypeARG, out type))
                {
                    throw new SyvarelException(string.Format("Invalid AddSeriesType: {0}", addSeriesysIdTypeARG));
                }

                return type;
            }

            string val;
            // Either key merely being present selects add-or-replace, and its value is ignored.
            if (state.Read("ADDSERIES", out val) || state.Read("REPLACESERIES", out val))
            {
                return AddSeriesType.AddOrReplaceSeriesType;
            }

            var isAddOrReplaceType = false;
            // Without explicit keys, the layout is inferred. No plots, or exactly one plot with no
            // series, means add-or-replace. Two or more plots, or one plot with series, means
            // sequential.
            var seriesDefs = SequentialPlotContentListGenerator.ExtractPlotContentContent(state);

            if (!seriesDefs.Any())
            {
                isAddOrReplaceType = true;
            }
            else if (seriesDefs.Count() == 1)
            {
                var plot = seriesDefs.SingleOrDefault();
                // plot is null only if the single element itself is null, which then counts as
                // sequential.
                if (plot != null)
                {
                    if (!plot.SeriesChildren.Any())
                    {
                        isAddOrReplaceType = true;
                    }
                }
            }

            return isAddOrReplaceType ? AddSeriesType.AddOrReplaceSeriesType : AddSeriesType.SequentialSeriesType;
        }
    }
}
