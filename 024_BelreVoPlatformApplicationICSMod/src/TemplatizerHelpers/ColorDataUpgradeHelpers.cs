/*
 * Builds a color data object for a chart series and wires it into that series' data children and
 * series info. CreateColorIcsData turns the state's date and color series infos into a data
 * object. InjectColorData puts that object at the color child index and aligns its frequency and
 * ticker with an existing child. NeedsColorDataInjection returns true only for series whose
 * template variable is of type Price or Volume and whose color child slot is empty.
 * AddColorDataToSeriesInfo appends a non-primary data source reference for the color data to a
 * series' behavior. The methods keep no shared state; each works only on its arguments.
 */
namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
    using BelreVo.Platform.Application.ICS.Model.Axis;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
    using BelreVo.Platform.Application.ICS.Model.DataDefinition;

    public static class ColorDataUpgradeHelpers
    {
        public static ICS_Data CreateColorIcsData(ICS_State state, BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Series series)
        {
            Contract.Requires(state != null);
            Contract.Requires(series != null);

            // copy all args of date series to new color series
            // copy the df of the color series to the new desc
            var dateSeriesInfo = state.GetSeriesCollection().getDateSeries();
            IList<string> dateSeriesArgs = dateSeriesInfo.getArgs();

            var colorSeriesInfo = state.GetSeriesCollection().getColorSeries();
            // The item definition is derived from both the date and the color series infos, so the
            // color data is keyed against the date axis.
            DataItemDefinition colorDataItemDefinition = ICS_Series.GetDataItemDefinitionFromSeriesInfo(dateSeriesInfo, colorSeriesInfo);

            IList<string> colorSeriesInfoArgs = colorSeriesInfo.getArgs();

            // X is labelled "Date" and Y "Color". Each side gets the attribute dictionary parsed
            // from its own series' args.
            FdsChartInfo colorDataFdsChartInfo = new FdsChartInfo(
                new DataSourceLabelInfo("Date", false),
                new DataSourceLabelInfo("Color", false),
                Attributes.GetAttrsAsDictionary(dateSeriesArgs),
                Attributes.GetAttrsAsDictionary(colorSeriesInfoArgs));

            var colorDataSourceDescriptor = new DataSourceDescriptor(colorDataItemDefinition, colorDataFdsChartInfo);

            var seriesName = series.Name;
            // The names embed the series name, so a series "S1" gives "X:Color(S1)" and
            // "Y:Color(S1)".
            var colorDataNameInfo = new FdsChartDataNameInfo(
                x: $"X:Color({seriesName})",
                y: $"Y:Color({seriesName})");

            ICS_Data colorData = ICS_Factories.CreateDataObject(state, colorDataSourceDescriptor, colorDataNameInfo, NoopAxis.Instance, false);

            // The Y label is forced to "Color", and the InTips attribute is set to "false" for the
            // Y side.
            colorData.Y.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, "Color");
            colorData.Y.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.InTips, "false");

            return colorData;
        }

        public static void InjectColorData(ICS_Data colorData, IList<ICS_Data> dataChildren)
        {
            Contract.Requires(colorData != null);
            Contract.Requires(dataChildren != null);

            // fill children with nulls if fewer than specified index is passed
            // leave it where it is if greater than specified index
            for (int i = dataChildren.Count; i < 5; i++)
            {
                dataChildren.Add(null);
            }

            // The first non-null child is picked before the color data is stored, so the new
            // object can't select itself. An item already sitting in the color slot can still be
            // picked, even though it is then replaced.
            var existingIcsData = dataChildren.FirstOrDefault(item => item != null);
            dataChildren[FdsChartConstants.IndexOfSeriesColorChild] = colorData;

            // prevents color data connection errors due to different ticker label in bess results
            // for instance one series has factors others don't or there is a currency override to the color data that differs from the rest of the chart
            if (existingIcsData != null)
            {
                // fix the frequency of $color
                colorData.UpdateIndividualFrequency(existingIcsData.Frequency);
                colorData.SetTicker(existingIcsData.Ticker);
            }
        }

        public static bool NeedsColorDataInjection(BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Series series, IEnumerable<ICS_Data> dataChildren, ChartTemplate chartTemplate)
        {
            Contract.Requires(series != null);
            Contract.Requires(dataChildren != null);
            Contract.Requires(chartTemplate != null);

            // Takes the first template variable whose Id equals the series name exactly (ordinal,
            // case-sensitive); with no match, injection is not needed.
            var icsVariable = chartTemplate.IcsVariables.Where(variable => variable.Id.Equals(series.Name, StringComparison.Ordinal)).FirstOrDefault();
            if (icsVariable == null)
            {
                return false;
            }

            // A color child counts as present only if ChildIds reaches the color index and that
            // entry is non-null; a short list means no color child.
            var hasColorChild = series.ChildIds.Count > FdsChartConstants.IndexOfSeriesColorChild && series.ChildIds[FdsChartConstants.IndexOfSeriesColorChild] != null;
            var varType = icsVariable.Type;
            // The comparison is ordinal, so "price" or "PRICE" fails the check.
            var typeCheck = varType.Equals("Price", StringComparison.Ordinal) || varType.Equals("Volume", StringComparison.Ordinal);

            return !hasColorChild && typeCheck;
        }

        public static SeriesInfo AddColorDataToSeriesInfo(SeriesInfo oldSeriesInfo, ICS_Data colorData)
        {
            Contract.Requires(oldSeriesInfo != null);
            Contract.Requires(colorData != null);

            // add color fill to new SeriesInfo
            var newSeriesBehavior = oldSeriesInfo.Behavior;

            // add color data to new SeriesInfo
            var seriesInfoDataSourceReferences = new List<DataSourceReference>(newSeriesBehavior.DataSourceReferences);

            var drawStyleCategory = UnknownDrawStyleCategory.Instance;
            // The color reference is neither primary nor shown in the report view. Its draw style
            // roles map the unknown category to the color child index, written as an
            // invariant-culture string, and the line category to its color role.
            var colorDataDataSourceReference = new DataSourceReference(
                colorData.Descriptor,
                isPrimary: false,
                isShownInReportView: false,
                isReportViewOptional: false,
                drawStyleRoles: new Dictionary<string, string>
                {
                    { drawStyleCategory.Type, FdsChartConstants.IndexOfSeriesColorChild.ToString(CultureInfo.InvariantCulture) },
                    { LineDrawStyleCategory.Instance.Type, LineDrawStyleCategory.Instance.ColorRole }
                },
                isDynamicallyGenerated: false);

            seriesInfoDataSourceReferences.Add(colorDataDataSourceReference);

            // The new SeriesInfo is built from a copy of the behavior with the extended data
            // source list and a null menu title.
            return new SeriesInfo(newSeriesBehavior.With(menuTitle: null, dataSources: seriesInfoDataSourceReferences));
        }
    }
}
