/*
 * Converts a series' comparison settings to and from the template form held by
 * IcsVariable.CompManager. When saving, AddCompSeriesIcsVariables turns each CompInfo that has
 * data into a CompOverride and records its list position as CompNum. The Get* helpers flatten the
 * attributes, annotations and drawings into SeriesAttribute records, Annotation records and JSON
 * strings. When loading, InitIcsSeriesCompOverrides rebuilds CompInfo objects with the Fill*
 * helpers and puts them on the series' CompSeriesManager queue. It inserts default comps where
 * positions are missing. On both paths, drawing date-times and intraday frequencies are reconciled
 * through the ChartingFeatureCollection, keyed by comp number.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using Newtonsoft.Json;
using CompOverride=BelreVo.Platform.Application.ICS.IcsChartTemplateLib.CompOverride;

namespace BelreVo.Platform.Application.ICS.Model
{
    public static class ComparisonSeriesTemplatizerHelper
    {
        #region Fill Series Comparison Data Methods

        public static void AddCompSeriesIcsVariables(ICS_Series series, IcsVariable icsVar, ICS_State icsState, ChartingFeatureCollection chartingFeatureCollection)
        {
            Contract.Requires(series != null);
            Contract.Requires(series.CompsManager != null);
            Contract.Requires(icsVar != null);
            Contract.Requires(icsState != null);
            Contract.Requires(chartingFeatureCollection != null);
            // There are no comp definitions for this series. 
            icsVar.CompManager = new CompManager();
            // A new CompManager is always assigned first, so a series with no comp data still gets
            // an empty manager: NumCompsManaged keeps its default value and CompOverrides is never
            // set.
            if (series.CompsManager.CompInfoWithDataCount <= 0)
            {
                return;
            }

            // There are comps to templatize.
            icsVar.CompManager.NumCompsManaged = series.CompsManager.TotalCompInfoCount;

            // Need to do it this way in case there are missing comps in the list.
            IList<CompInfo> compInfoList = series.CompsManager.GetAllCompInfo();
            var compOverrides = new List<CompOverride>();
            for (int j = 0; j < compInfoList.Count; j++) 
            {
                CompInfo ci = compInfoList[j];
                if (ci.HasData() == false) 
                {
                        continue;
                }
                
                // Loop through compInfo objects
                // Set Default Properties to read from CompInfo
                var compOverride = new CompOverride();
                
                // CompNum is the list index, not a running count of saved overrides. That index is
                // what lets loading put each comp back in its original slot.
                compOverride.CompNum = j;
                compOverride.IsDefault = ci.HasDefaultSettings;
                compOverride.Currency = ci.CurrencyCode.Currency;
                compOverride.DrawStyle = ci.DrawStyle;
                compOverride.Axis = ci.AxisType;
                // A null frequency means "use the series' default" and is stored as the blank
                // frequency's id.
                compOverride.Frequency = ci.Frequency != null ? ci.Frequency.ResolvedId : FrequencySetting.Blank.Id;
                compOverride.EndOfLineLabels = ci.EndOfLineLabels;
                // Series attributes storage
                if (ci.SeriesAttributes.Count > 0)
                {
                    compOverride.SeriesAttributes = GetSeriesAttributes(ci);
                }

                // Annotation Storage
                if (ci.AnnotationInfoList.Count > 0)
                {
                    compOverride.Annotations = GetAnnotationInfo(ci, icsState);
                }

                // DrawingData Storage
                if (ci.SeriesDrawingDataList.Count > 0)
                {
                    compOverride.DrawingTools = GetDrawingTools(ci, compOverride.CompNum, chartingFeatureCollection);
                }

                compOverrides.Add(compOverride);
            }
            icsVar.CompManager.CompOverrides = compOverrides;

        }

        /// <summary>
        /// Produces one SeriesAttribute per dictionary entry, in the dictionary's enumeration
        /// order.
        /// </summary>
        public static IEnumerable<SeriesAttribute> GetSeriesAttributes(CompInfo ci)
        {
            Contract.Requires(ci != null);
            Contract.Requires(ci.SeriesAttributes != null);

            var result = new List<SeriesAttribute>(ci.SeriesAttributes.Count);

            foreach (var kvp in ci.SeriesAttributes)
            {
                var seriesAttribute = new SeriesAttribute();
                seriesAttribute.Name = (kvp.Key);
                seriesAttribute.Value = (kvp.Value);
                result.Add(seriesAttribute);
            }

            return result;
        }

        public static IEnumerable<Annotation> GetAnnotationInfo(CompInfo ci, ICS_State icsState)
        {
            Contract.Requires(ci != null);
            Contract.Requires(ci.AnnotationInfoList != null);
            Contract.Requires(icsState != null);

            // The resource manager is resolved once, before the loop, and is used to turn each
            // annotation's enum id into its code string.
            var staticResourceManager = icsState.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();

            var result = new List<Annotation>(ci.AnnotationInfoList.Count);
            foreach (SelectedAnnotation selAnnot in ci.AnnotationInfoList)
            {
                var annot = new Annotation();
                annot.AnnotSize = selAnnot.MarkerIndexSize;
                annot.TextSize = selAnnot.TextIndexSize;

                annot.AnnotationName = ICS_Annotation.ConvertEnumToCodeString(selAnnot.AnnotID, staticResourceManager);
                
                SetCommonAnnotationValues(selAnnot, annot);

                result.Add(annot);
            }
            return result;
        }

        /// <summary>
        /// Runs the date-time serialization helper on the drawings before turning each one into
        /// JSON, so any changes the helper makes to the drawing objects are part of the returned
        /// strings.
        /// </summary>
        public static IEnumerable<string> GetDrawingTools(CompInfo ci, int compNum, ChartingFeatureCollection chartingFeatureCollection)
        {
            Contract.Requires(ci != null);
            Contract.Requires(ci.SeriesDrawingDataList != null);

            var result = new List<string>(ci.SeriesDrawingDataList.Count);
            // This is a new list, but because SeriesDrawingData converts to BaseDrawingData as a
            // reference type, its elements are the same objects that ci holds and that are
            // serialized below.
            var seriesDrawingList = new List<BaseDrawingData>(ci.SeriesDrawingDataList);
            // The helper takes a map from comp number to drawings; a comp number of 2 becomes the
            // key "2". FillDrawingTools builds its key the same way.
            var baseDrawingDataDictionary = new Dictionary<string , IList<BaseDrawingData>> { { compNum.ToString("D"), seriesDrawingList } };
            DrawingToolDateTimeFeatureReconciliationHelper.DrawingToolDateTimeSerializationHelper(chartingFeatureCollection, baseDrawingDataDictionary);
            foreach (var i in ci.SeriesDrawingDataList)
            {
                string sd = DrawingDataJsonConverter.Serialize(i);
                result.Add(sd);
            }
            return result;
        }

        private static void SetCommonAnnotationValues(SelectedAnnotation selAnnot, Annotation annot)
        {
            annot.Filter = selAnnot.Filter;
            // ToList gives the Annotation its own list of filters instead of sharing the source
            // sequence.
            annot.FilterList = selAnnot.Filters.ToList();
            annot.CheckBoxes = selAnnot.Checks;
            annot.Text = selAnnot.Text;
            annot.AnnotColor = selAnnot.ColorAsInt;
            annot.TextColor = selAnnot.TextColorAsInt;
            annot.MarkerType = selAnnot.MarkerType;
            annot.Arguments = selAnnot.Arguments;
        }

        #endregion

        
        #region Init Series Comparison Data Methods

        public static void InitIcsSeriesCompOverrides(
            ICS_Series seriesObj,
            IcsVariable icsVar,
            ICS_State icsState,
            Model.Documents.ChartingFeatureCollection chartingFeatureCollection)
        {
            Contract.Requires(icsVar != null);
            Contract.Requires(seriesObj != null);
            Contract.Requires(icsState != null);
            Contract.Requires(chartingFeatureCollection != null);
            // Nothing is added to the series when no comps were recorded or when no overrides were
            // saved. In those cases the CompSeriesManager is left unchanged.
            if (icsVar.CompManager == null || icsVar.CompManager.NumCompsManaged == 0)
            {
                // This series doesnt have any comps defined..
            }
            else if (icsVar.CompManager.CompOverrides != null && icsVar.CompManager.CompOverrides.Any())
            {
                CompSeriesManager csm = seriesObj.CompsManager;
                
                // Need a temporary dictionary to eliminate missing comps because the comp list is bad - will have
                // holes.  comp numbers need to be sequential.
                var compInfoDict = new Dictionary<int, CompInfo>();

                // Overrides are processed in CompNum order. If two overrides share a CompNum, the
                // later one replaces the earlier one in the dictionary.
                foreach (CompOverride compOverride in icsVar.CompManager.CompOverrides.OrderBy(c => c.CompNum))
                {                     
                    // Create compettor info
                    CompInfo ci = new CompInfo();

                    // Default Properties
                    ci.HasDefaultSettings = compOverride.IsDefault;
                    // The saved values overwrite the defaults set by the constructor. Frequency is
                    // set before the intraday helper runs, so that helper sees the restored value
                    // for this series name and comp number. The colour feature then fills
                    // ColorSetting in the same way.
                    ci.CurrencyCode = new CurrencyInfo(compOverride.Currency);
                    ci.AxisType = compOverride.Axis;
                    ci.DrawStyle = compOverride.DrawStyle;
                    ci.Frequency = FrequencySetting.GetOrCreate(compOverride.Frequency);
                    IntradayFrequencyFeatureReconciliationHelper.IntradayFrequencyDeserializationHelper(chartingFeatureCollection, ci, seriesObj.Name, compOverride.CompNum);
                    SeriesColorsFeature.PopulateCompWithFeature(chartingFeatureCollection, ci, seriesObj.Name, compOverride.CompNum);
                    ci.EndOfLineLabels = compOverride.EndOfLineLabels;

                    // Series Attributes
                    FillSeriesAttributes(ci, compOverride);

                    // Annotations
                    FillAnnotationInfo(ci, compOverride, icsState);

                    // Drawing Tools
                    FillDrawingTools(ci, compOverride, chartingFeatureCollection);

                    compInfoDict[compOverride.CompNum] = ci;
                }

                // Ok, so now populate the CompSeriesManager with the CompInfo objects.
                for (int i = 0; i < icsVar.CompManager.NumCompsManaged; i++)
                {
                    CompInfo compInfo;
                    if (!compInfoDict.TryGetValue(i, out compInfo))
                    {
                        compInfo = new CompInfo();
                    }
                    csm.AddCompInfoToQueue(compInfo);
                }
            } // else = No comp overrides specified...
        }

        public static void FillSeriesAttributes(CompInfo ci, CompOverride compOverride)
        {
            Contract.Requires(ci != null);
            Contract.Requires(ci.SeriesAttributes != null);
            Contract.Requires(compOverride != null);
            Contract.Requires(compOverride.SeriesAttributes != null);
            // If two attributes share a name, the later value wins.
            foreach (var customSeriesAttribute in compOverride.SeriesAttributes)
            {
                ci.SeriesAttributes[customSeriesAttribute.Name] = customSeriesAttribute.Value;
            }
        }

        public static void FillAnnotationInfo(CompInfo ci, CompOverride compOverride, ICS_State icsState)
        {
            Contract.Requires(ci != null);
            Contract.Requires(compOverride != null);
            Contract.Requires(compOverride.Annotations != null);
            Contract.Requires(icsState != null);
            
            foreach (var annotation in compOverride.Annotations)
            {
                // An annotation whose name cannot be resolved to an id is skipped without error.
                var annotationId = icsState.GetAnnotationValueFromString(annotation.AnnotationName);

                if (annotationId.HasValue)
                {
                    var staticResourceManager = icsState.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
                    var compAnnotation = new SelectedAnnotation(
                        annotationId.Value,
                        annotation.FilterList,
                        annotation.Filter,
                        annotation.CheckBoxes,
                        annotation.AnnotColor,
                        annotation.TextColor,
                        annotation.AnnotSize,
                        annotation.TextSize,
                        annotation.MarkerType,
                        annotation.Text,
                        annotation.Arguments,
                        staticResourceManager);
                    ci.AnnotationInfoList.Add(compAnnotation);
                }
            }
        }

        public static void FillDrawingTools(CompInfo ci, CompOverride compOverride, ChartingFeatureCollection chartingFeatureCollection)
        {
            Contract.Requires(ci != null);
            Contract.Requires(ci.SeriesDrawingDataList != null);
            Contract.Requires(compOverride != null);
            Contract.Requires(compOverride.DrawingTools != null);

            // The first string that fails to parse stops the loop with a FormatException that
            // includes the offending JSON. Drawings parsed before it have already been added to
            // ci.
            foreach (var drawingTool in compOverride.DrawingTools)
            {
                try 
                {
                    var drawingTemplate = DrawingDataJsonConverter.Deserialize<SeriesDrawingData>(drawingTool);
                    ci.SeriesDrawingDataList.Add(drawingTemplate);
                }
                catch (JsonException ex)
                {
                    throw new FormatException(string.Format("Error parsing drawing tools. Json: '{0}'", drawingTool), ex);
                }
                
            }
            // After all drawings are parsed, their date-times are reconciled in one pass, keyed by
            // the comp number in the same "D" format used when saving.
            var seriesDrawingDataList = new List<BaseDrawingData>(ci.SeriesDrawingDataList);
            var seriesDrawingDictionary = new Dictionary<string , IList<BaseDrawingData>> { { compOverride.CompNum.ToString("D"), seriesDrawingDataList } };
            DrawingToolDateTimeFeatureReconciliationHelper.DrawingToolDateTimeDeserializationHelper(chartingFeatureCollection, seriesDrawingDictionary);
        }

        #endregion
    }
}
