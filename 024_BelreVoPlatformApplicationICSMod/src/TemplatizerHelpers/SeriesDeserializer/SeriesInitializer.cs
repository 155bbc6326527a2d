/*
 * Copies settings from a template series and its catalog variable onto a chart series while a
 * template is deserialized. InitializeSeries first applies the template ticker.
 * InitIcsSeriesObject then sets, in order: frequency, attribute color, feature colors and
 * technical indicators, axis mode, compare, index, relative, currency, hide, ticker, label and
 * description, axis, start and end dates, and valuation-line details, with comparison overrides
 * last. Later steps can override earlier ones; for example, the variable ticker can replace the
 * template ticker. Apart from frequency and axis, which always get a value, each setting is
 * applied only when its source holds one.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Serialization.TechnicalIndicatorsFeature;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using Newtonsoft.Json;
using JetBrains.Annotations;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
    // This class shouldn't know about certain concrete series types
    // but does, because all logic for initializing series is in one
    // place.
    internal static class SeriesInitializer
    {
        public static void InitializeSeries(ICS_Series icsSeries, IcsChartTemplateLib.Series series, IcsVariable icsSeriesVariable, IcsSeries icsSeriesSerialized, ICS_State state, ChartingFeatureCollection featureCollection, IDictionary<string, string> hardCodeFqlUpgradeToTechnicalParams, bool useTemplateTicker, int axis, bool isPrototypeTemplate)
        {
            // A SeriesDrawingSeries keeps its ticker. Every other series takes the template ticker
            // here, which the variable ticker may still replace further down.
            if (!(icsSeries is SeriesDrawingSeries))
            {
                icsSeries.SetTicker(series.Ticker);
            }

            InitIcsSeriesObject(useTemplateTicker, axis, icsSeries, icsSeriesVariable, icsSeriesSerialized, state, featureCollection, hardCodeFqlUpgradeToTechnicalParams, isPrototypeTemplate);
        }

        private static void InitIcsSeriesObject(bool useTemplateTicker, int axis, [NotNull] ICS_Series seriesObj, [NotNull] IcsVariable var, [CanBeNull] IcsSeries series, [NotNull] ICS_State state, ChartingFeatureCollection featurecollection, IDictionary<string, string> hardCodeFqlUpgradeToTechnicalParams, bool isPrototypeTemplate)
        {
            Contract.Requires(var != null);
            Contract.Requires(seriesObj != null);
            Contract.Requires(state != null);
            Contract.Requires(featurecollection != null);

            //Set frequency on the series
            if (!string.IsNullOrEmpty(var.Frequency) && !var.Frequency.Equals("''"))
            {
                var icsFreq = var.Frequency;
                seriesObj.Frequency = FrequencySetting.GetOrCreate(icsFreq);
            }
            else
            {
                // Reached when the frequency is null, empty or the literal '' value.
                seriesObj.Frequency = FrequencySetting.Automatic;
            }

            // Runs after the frequency is assigned, so the reconciliation works with the value
            // just set.
            IntradayFrequencyFeatureReconciliationHelper.IntradayFrequencyDeserializationHelper(featurecollection, seriesObj);

            string attrValue;
            // The color key is tried as given and then in upper case. Because of else-if, a
            // lowercase key that is present but holds a non-numeric value does not fall through to
            // the upper-case key.
            if (seriesObj.ObjectAttributes.TryGetAttributeValue(FdsChartConstants.SeriesColor, out attrValue))
            {
                int seriesColorValue;
                // A value that is not an integer leaves the existing color setting unchanged.
                if (int.TryParse(attrValue, out seriesColorValue))
                {
                    var color = FdsChartUtilities.FdsChartAttributeValueToColor(seriesColorValue);
                    seriesObj.ColorSetting = new SeriesColorSettings.SolidColorSetting(false, color);
                }
            }
            else if(seriesObj.ObjectAttributes.TryGetAttributeValue(FdsChartConstants.SeriesColor.ToUpper(CultureInfo.InvariantCulture), out attrValue))
            {
                int seriesColorValue;
                if (int.TryParse(attrValue, out seriesColorValue))
                {
                    var color = FdsChartUtilities.FdsChartAttributeValueToColor(seriesColorValue);
                    seriesObj.ColorSetting = new SeriesColorSettings.SolidColorSetting(false, color);
                }
            }

            // Prototype templates skip feature colors and technical indicators. For all other
            // templates, both run after the attribute color has been applied.
            if (isPrototypeTemplate == false)
            {
                SeriesColorSettings.SeriesColorsFeature.PopulateSeriesWithFeature(featurecollection, seriesObj);

                TechnicalIndicatorsFeature.PopulateTechnicalIndicatorsForSingleSeries(featurecollection, seriesObj, hardCodeFqlUpgradeToTechnicalParams);
            }


            // Each nullable setting below is applied only when the variable carries a value.
            if (var.AutoAxis.HasValue)
            {
                seriesObj.ChangeAxisSelectionType(var.AutoAxis.Value);
            }

            if (var.SeriesCompare.HasValue)
            {
                seriesObj.SetCompare(var.SeriesCompare.Value);
            }

            if (var.SeriesIndex.HasValue)
            {
                seriesObj.SetIndex(var.SeriesIndex.Value);
            }

            if (var.SeriesRelative.HasValue)
            {
                seriesObj.SetRelative(var.SeriesRelative.Value);
            }

            if (var.Currency != null)
            {
                seriesObj.SetCurrency(new CurrencyInfo(var.Currency));
            }

            if (var.DefaultedCurrency != null)
            {
                // A false flag does nothing; only true resets the series to its default currency.
                if (var.DefaultedCurrency.Value)
                {
                    seriesObj.DefaultCurrency();
                }
            }

            if (var.SeriesHide.HasValue)
            {
                seriesObj.SetHide(var.SeriesHide.Value);
            }

            // Runs after InitializeSeries has set the template ticker, so a non-empty variable
            // ticker wins whenever useTemplateTicker is set.
            if (useTemplateTicker && !string.IsNullOrEmpty(var.Ticker))
            {
                seriesObj.SetTicker(var.Ticker);
            }

            UpdateLabelAndDescription(seriesObj, var);
                
            // default to axis I
            if (axis == 0)
                seriesObj.SetAxis(1, false, true); // default to axis I
            else
                seriesObj.SetAxis(axis, false, true); // use axis specified

            // Dates and auxiliary info come only from the serialized series, which may be null.
            if (series != null)
            {
                if (!string.IsNullOrEmpty(series.StartDate))
                {
                    // Dates are stored as JSON text, and reading them as ContextRelativeDate needs
                    // the custom converter.
                    var startDate = JsonConvert.DeserializeObject<ContextRelativeDate>(series.StartDate, new Serialization.ContextRelativeDateConverter());
                    seriesObj.SetStartDate(startDate);
                }

                if (!string.IsNullOrEmpty(series.EndDate))
                {
                    var endDate = JsonConvert.DeserializeObject<ContextRelativeDate>(series.EndDate, new Serialization.ContextRelativeDateConverter());
                    seriesObj.SetEndDate(endDate);
                }

                if (!string.IsNullOrEmpty(series.AuxilarySeriesInfoJSON))
                {
                    // Only valuation-line series use the auxiliary JSON; for any other series type
                    // it is ignored.
                    var valuationLine = seriesObj as ValuationLineSeries;
                    if (valuationLine != null)
                    {
                        var valuationLineInfo = JsonConvert.DeserializeObject<ValuationLineInfo>(series.AuxilarySeriesInfoJSON);
                        valuationLine.ApplyAuxilarySerializationInfo(valuationLineInfo);
                    }
                }
            }

            // Comparison overrides are set up only when the variable manages at least one
            // comparison.
            if (var.CompManager != null && var.CompManager.NumCompsManaged > 0)
            {
                ComparisonSeriesTemplatizerHelper.InitIcsSeriesCompOverrides(seriesObj, var, state, featurecollection);
            }
        }

        private static void UpdateLabelAndDescription([NotNull] ICS_Series seriesObj, IcsVariable var)
        {
            // Series with technical parameters take their text from the series behavior label.
            if (seriesObj.TechnicalParametersManager.GetParameterList().Count > 0)
            {
                var description = seriesObj.SeriesBehavior.Label;

                // Handle inverted label and description from FDSChart serialization.
                if (seriesObj.Description.Equals(var.Description))
                {
                    // The behavior label goes to UpdateLabel when the description already matches
                    // the variable's description, and to the description format string otherwise.
                    seriesObj.UpdateLabel(description);
                }
                else
                {
                    seriesObj.DescriptionFormatString = description;
                }
            }
            else if (!string.IsNullOrEmpty(var.Description))
            {
                seriesObj.DescriptionFormatString = var.Description;
            }
            else
            {
                // Nothing changed, so the tooltip refresh is skipped.
                return;
            }

            // Refreshes the tooltip after either branch has changed the label or the description.
            seriesObj.UpdateTooltip();
        }
    }
}
