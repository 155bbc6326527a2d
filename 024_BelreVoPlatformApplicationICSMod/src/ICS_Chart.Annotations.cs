/*
 * Partial ICS_Chart members that manage annotations, styling, per-series frequency, chart-type
 * behavior, pick handling and Y-axis assignment for the chart's plots and series. Annotations are
 * tracked in m_mAnnotations, a map from a parent object name to that parent's annotation list.
 * Adding and removing keep this map, the owning series' annotation info and the annotation menu
 * events in step, and the request/process update pair walks every mapped annotation only while the
 * chart frequency supports annotations. Style, axis and snap changes are written both into the
 * model (ObjectAttributes or series state) and into the chart wrapper returned by
 * _state.GetChart(). Many mutating methods end by raising RefreshALVATECChart, directly or through
 * a forceRefresh flag, so batch callers can pass false and refresh once.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model
{
    public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
    {
        /// <summary>
        /// Creates the annotation through AddAnnotationToChart, hands a usage-log payload
        /// describing how it differs from the default for its ID to TryLogAsJsonValue, then updates
        /// the new annotation and optionally refreshes the chart. The payload builder is passed
        /// even when no annotation was created because no parent plot was found.
        /// </summary>
        public void AddAnnotation(SelectedAnnotation annot, string parentName, bool addToMap, bool forceRefresh)
        {
            ICS_Annotation annotation = AddAnnotationToChart(annot, parentName, addToMap);

            LogUsageUtilities.TryLogAsJsonValue(
                LoggingConstants.UsageLogging,
                "AnnotationAdded",
                () =>
                {
                    // The payload is built from the annotation list's ID-to-name table and a
                    // default annotation for the same ID, both obtained from the static resource
                    // manager.
                    var staticResourceManager = State.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
                    var annotName = staticResourceManager.AnnotationList.toName[annot.AnnotID];
                    // The baseline is a SelectedAnnotation for the same AnnotID with an empty
                    // filter list; each property check below records a key only when the given
                    // annotation differs from this baseline.
                    var defaultAnnot = new SelectedAnnotation(annot.AnnotID, new List<string>(), staticResourceManager);
                    IDictionary<string, object> updatedPropertiesMap = new Dictionary<string, object>();

                    if (!annot.AnnotColor.Equals(defaultAnnot.AnnotColor))
                    {
                        updatedPropertiesMap.Add("AnnotColor", annot.AnnotColor.ToString());
                    }

                    if (!annot.TextColor.Equals(defaultAnnot.TextColor))
                    {
                        updatedPropertiesMap.Add("TextColor", annot.TextColor.ToString());
                    }

                    // SequenceEqual compares in order, so the same filters in a different order
                    // count as a change.
                    if (!annot.Filters.SequenceEqual(defaultAnnot.Filters))
                    {
                        updatedPropertiesMap.Add("Filters", annot.Filters);
                    }

                    if (annot.TextSize != defaultAnnot.TextSize)
                    {
                        updatedPropertiesMap.Add("TextSize", annot.TextSize);
                    }

                    if (!string.Equals(annot.Text, defaultAnnot.Text))
                    {
                        updatedPropertiesMap.Add("Text", annot.Text);
                    }

                    if (annot.MarkerIndexSize != defaultAnnot.MarkerIndexSize)
                    {
                        updatedPropertiesMap.Add("MarkerIndexSize", annot.MarkerIndexSize);
                    }

                    if (annot.TextIndexSize != defaultAnnot.TextIndexSize)
                    {
                        updatedPropertiesMap.Add("TextIndexSize", annot.TextIndexSize);
                    }

                    if (annot.MarkerType != defaultAnnot.MarkerType)
                    {
                        updatedPropertiesMap.Add("MarkerType", annot.MarkerType);
                    }

                    // When Equals reports a difference that none of the checked properties
                    // explain, the single key Other is recorded, so changedProperties is never
                    // empty for a customized annotation. With only AnnotColor changed, the map
                    // holds just AnnotColor and Other is not added.
                    if (!annot.Equals(defaultAnnot) && updatedPropertiesMap.Count == 0)
                    {
                        updatedPropertiesMap.Add("Other", true);
                    }

                    var theObject = GetObject(parentName);
                    // Falls back in order: the plot's Type when the parent is a plot, the series
                    // behavior Id when it is a series, otherwise the raw parentName string.
                    var seriesType = (theObject as ICS_Plot)?.Type ??
                        (theObject as ICS_Series)?.SeriesBehavior.Id ??
                        parentName;

                    // changedProperties repeats the map's keys, while annotationProperties carries
                    // the keys with their changed values.
                    return new
                    {
                        annotID = annotName,
                        seriesType,
                        wasAnnotationCustomized = !annot.Equals(defaultAnnot),
                        filters = annot.Filters.Select(filter => filter.ToString()).ToArray(),
                        changedProperties = updatedPropertiesMap.Keys.ToArray(),
                        annotationProperties = updatedPropertiesMap,
                        filePathInfo = this.ChartDocumentInfo.GuiFilePathInfo.ToString(),
                        chartType = this.ChartTypeBehaviorKey
                    };
                });


            // Null here means AddAnnotationToChart found no parent plot.
            if (annotation != null)
            {
                annotation.Update();
            }

            if (forceRefresh)
            {
                RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        /// <summary>
        /// Builds an annotation object for a plot or series, marks it active, optionally tracks it
        /// in m_mAnnotations and records it on the owning series; returns null when no parent plot
        /// can be resolved.
        /// </summary>
        public ICS_Annotation AddAnnotationToChart(SelectedAnnotation annotation, string parentName, bool addToMap)
        {
            string parentPlotName = parentName;

            // Names beginning with PLOT are used as plot names directly; any other name is
            // resolved to the plot that lists it among its children.
            if (!parentName.StartsWith("PLOT"))
            {
                parentPlotName = GetParentPlot(parentName)?.Name;
            }

            // An unresolved parent means nothing is created, mapped or recorded on a series.
            if (parentPlotName == null)
            {
                return null;
            }

            var annotationObj = ICS_Factories.CreateAnnotationObject(_state, parentName, parentPlotName, annotation);
            annotationObj.IsActive = true;

            // An annotation created with addToMap false is not in the map, so RemoveAnnotation,
            // the request/process update pair and RemoveAllAnnotations never reach it.
            if (addToMap)
            {
                // The list for a parent is created with its first annotation; duplicates are not
                // checked, so adding the same annotation twice yields two entries.
                if (m_mAnnotations.TryGetValue(parentName, out var mapAnnotations))
                {
                    mapAnnotations.Add(annotationObj);
                }
                else
                {
                    mapAnnotations = new List<ICS_Annotation>();
                    mapAnnotations.Add(annotationObj);
                    m_mAnnotations.Add(parentName, mapAnnotations);
                }

                // The menu Add event is raised only for annotations whose Filter is empty;
                // filtered ones are mapped without a menu notification.
                if (annotation.Filter == "")
                {
                    RaiseChartEvent(new AnnotationMenuChangedArgs(parentName, AnnotationMenuChangedArgs.Operation.Add, annotationObj.AnnotID));
                }
            }

            // Runs whether or not the annotation was mapped; nothing happens when parentName names
            // no series, such as a plot name.
            AddAnnotationInfoToSeries(parentName, annotation);

            return annotationObj;
        }

        private void AddAnnotationInfoToSeries(string parentName, SelectedAnnotation annotation)
        {
            ICS_Series series = GetSeries(parentName);

            if (series != null)
            {
                series.AddAnnotationInfo(annotation);
            }
        }

        /// <summary>
        /// Removes from both the map and the chart and refreshes.
        /// </summary>
        public void RemoveAnnotation(SelectedAnnotation annotation, string parentName)
        {
            RemoveAnnotation(annotation, parentName, true, true);
        }

        /// <summary>
        /// Deactivates and removes from the chart the first mapped annotation under parentName that
        /// isEqual reports as matching, optionally dropping it from the map, then clears the
        /// series' annotation info and refreshes tooltips.
        /// </summary>
        public void RemoveAnnotation(SelectedAnnotation annotation, string parentName, bool removeFromMap, bool forceRefresh)
        {
            List<ICS_Annotation> mapAnnotations;
            if (m_mAnnotations.TryGetValue(parentName, out mapAnnotations))
            {
                foreach (ICS_Annotation mapAnnotation in mapAnnotations)
                {
                    // check to see if annotation is equal
                    if (mapAnnotation.isEqual(annotation))
                    {
                        // Only the first match is handled; the loop breaks right after.
                        mapAnnotation.IsActive = false;
                        mapAnnotation.RemoveMeFromChart();
                        if (removeFromMap)
                        {
                            // Removing from the list being enumerated is possible only because the
                            // loop breaks straight after; continuing the foreach would make the
                            // List enumerator throw InvalidOperationException.
                            mapAnnotations.Remove(mapAnnotation);
                            if (mapAnnotations.Count == 0)
                            {
                                // An emptied list is removed together with its key.
                                m_mAnnotations.Remove(parentName);
                            }
                        }
                        // Raised for every matched annotation, whatever its Filter.
                        RaiseChartEvent(new AnnotationMenuChangedArgs(parentName, AnnotationMenuChangedArgs.Operation.Remove, annotation.AnnotID));
                        break;
                    }
                }
            }

            // Runs even when no mapped annotation matched.
            RemoveAnnotationInfoFromSeries(parentName, annotation);

            // The crosshair tooltip is refreshed after every removal call, matched or not.
            _state.GetStyleset().UpdateCrosshairsTooltip();

            if (forceRefresh)
            {
                RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        private void RemoveAnnotationInfoFromSeries(string parentName, SelectedAnnotation annotation)
        {
            ICS_Series series = GetSeries(parentName);

            if (series != null)
            {
                series.RemoveAnnotationInfo(annotation);
            }
        }

        /// <summary>
        /// A null Frequency is treated the same as one that does not support annotations.
        /// </summary>
        private bool ShouldUpdateAnnotations()
        {
            if (this.Frequency == null || !this.Frequency.SupportsAnnotations())
            {
                // don't update annotations that don't support this frequency
                return false;
            }

            return true;
        }

        /// <summary>
        /// Forwards the replace request to every plot in Plots order.
        /// </summary>
        protected void RaiseReplaceAllDataPoints()
        {
            foreach (ICS_Plot plot in Plots)
            {
                plot.RaiseReplaceAllDataPoints();
            }
        }

        /// <summary>
        /// First half of the annotation update: each mapped annotation adds its data requests to
        /// fqlRequests, which ProcessAnnotationUpdate later reads back from the same group.
        /// </summary>
        public void RequestAnnotationUpdate(DataRequestGroup fqlRequests, bool removeFirst)
        {
            if (!ShouldUpdateAnnotations())
            {
                // Annotations are taken off the chart but the map is kept, so they are requested
                // again once the frequency supports annotations.
                RemoveAllAnnotations(false, false);
                return;
            }

            if (removeFirst)
            {
                // Clears drawn annotations before re-requesting so stale drawings do not remain
                // next to the updated ones.
                RemoveAllAnnotations(false, false);
            }

            foreach (KeyValuePair<string, List<ICS_Annotation>> kvPair in m_mAnnotations)
            {
                foreach (ICS_Annotation annotation in kvPair.Value)
                {
                    annotation.RequestUpdate(fqlRequests);
                }
            }
        }

        /// <summary>
        /// Second half of the update: each mapped annotation consumes its results from fqlRequests;
        /// it does nothing under an unsupported or null frequency.
        /// </summary>
        public void ProcessAnnotationUpdate(DataRequestGroup fqlRequests)
        {
            if (!ShouldUpdateAnnotations())
            {
                return;
            }

            foreach (KeyValuePair<string, List<ICS_Annotation>> kvPair in m_mAnnotations)
            {
                foreach (ICS_Annotation annotation in kvPair.Value)
                {
                    annotation.ProcessUpdate(fqlRequests);
                }
            }
        }

        /// <summary>
        /// Removes every mapped annotation from the chart; with clearMap false the map is left
        /// intact so the same annotations can be requested again.
        /// </summary>
        public void RemoveAllAnnotations(bool clearMap, bool forceRefresh)
        {
            foreach (KeyValuePair<string, List<ICS_Annotation>> kvPair in m_mAnnotations)
            {
                foreach (ICS_Annotation annotation in kvPair.Value)
                {
                    annotation.RemoveMeFromChart();
                }
            }

            if (clearMap)
            {
                m_mAnnotations.Clear();
            }

            if (forceRefresh)
            {
                RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        /// <summary>
        /// Returns the live map itself, so changes made by callers change the chart's annotation
        /// state directly.
        /// </summary>
        public IDictionary<string, List<ICS_Annotation>> GetAnnotationList()
        {
            return m_mAnnotations;
        }

        /// <summary>
        /// With stylizeChildren, every non-null plot is stylized before the chart's own styles are
        /// applied.
        /// </summary>
        internal void StylizeMe(bool stylizeChildren)
        {
            if (stylizeChildren)
            {
                ApplyActionOnAllNonNullPlots(plot => plot.StylizeMe());
            }
            this.StylizeMe();
        }

        /// <summary>
        /// Rebuilds the chart's style attributes from the state's default styles and pushes the
        /// full set to the chart wrapper.
        /// </summary>
        internal void StylizeMe()
        {
            // Clearing first keeps styles from an earlier pass from surviving when the defaults no
            // longer contain them.
            this.ObjectAttributes.ClearStyleAttributes();

            foreach (KeyValuePair<string, string> kvPair in _state.GetChartDefaultStyles())
            {
                this.ObjectAttributes.ChangeStyleAttribute(kvPair.Key, kvPair.Value);
            }

            var chartWrapper = _state.GetChart();
            chartWrapper.SetAttributes(string.Empty, SetFlags.SET_NO_FLAGS, this.ObjectAttributes.GetStyleAttributes());
            // Records that the chart has been stylized; ClearStyles resets it.
            _beenStylized = true;
        }

        /// <summary>
        /// Reverses styling: plots are cleared, the model's style attributes emptied, the chart
        /// reset through the ResetAttrDefault action and the state's default stylesets discarded.
        /// </summary>
        internal void ClearStyles()
        {
            ApplyActionOnAllNonNullPlots(plot => plot.ClearStyles());

            ObjectAttributes.ClearStyleAttributes();

            var chart = _state.GetChart();
            chart.ObjectAction(string.Empty, ActionFlags.ACTION_NO_FLAGS, FdsChartConstants.ResetAttrDefault, string.Empty);

            _beenStylized = false;
            _state.ClearDefaultStylesets();
        }

        public void DoIndicatorsChange()
        {
            // Requests a full chart refresh.
            RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// Sets CrosshairsSnapToSeries to the first non-null series found when walking plots in
        /// order; the return inside the loop stops after that one, and nothing is set when no
        /// series exists.
        /// </summary>
        public void DoCrosshairSnapSeriesNaming()
        {
            foreach (var firstSeries in this.Plots.SelectMany(plot => plot.Series.Where(series => series != null)))
            {
                this._state.GetChart().SetAttribute("", SetFlags.SET_NO_FLAGS, "CrosshairsSnapToSeries", firstSeries.Name);
                return;
            }
        }

        /// <summary>
        /// Sets a series' frequency, changing the smallest frequency if needed.
        /// </summary>
        public void UpdateIndividualFreq(string seriesName, FrequencySetting newFreq, bool doGridColRemoval, bool forceRefresh)
        {
            // Both the series and a plot containing it must exist; otherwise the call does
            // nothing.
            ICS_Series series = GetSeries(seriesName);
            ICS_Plot plot = GetParentPlot(seriesName);
            if (series == null || plot == null)
            {
                return;
            }

            // auto_freq is the frequency that Automatic currently resolves to, used to compare an
            // Automatic request against concrete ones.
            FrequencySetting auto_freq = _state.GetAutomaticFrequency();
            FrequencySetting old_freq = series.Frequency;
            // wanted_freq keeps the request as given, including Automatic, because newFreq may be
            // rewritten to auto_freq below.
            FrequencySetting wanted_freq = newFreq;

            if (old_freq == newFreq)
            {
                // same setting ignore it..
                return;
            }

            //if we're going from auto->current_freq or current_freq->auto, instate the frequency but don't actually make the data update.
            if ((newFreq == auto_freq && old_freq == FrequencySetting.Automatic)
                || (newFreq == FrequencySetting.Automatic && old_freq == auto_freq))
            {
                // Switching between Automatic and the concrete frequency it resolves to changes no
                // data, so only the setting and the smallest frequency are stored.
                series.Frequency = newFreq;
                _state.SetSmallestFrequency(newFreq);
                return;
            }
            //if we're going to auto, convert so we can check against the auto freq
            else if (FrequencySetting.Automatic == newFreq)
            {
                // From here on, an Automatic request is compared as its resolved frequency.
                newFreq = auto_freq;
            }

            //if current and new both match the automatic frequency, just instate it
            if (newFreq == auto_freq && old_freq == auto_freq)
            {
                series.Frequency = newFreq;
                _state.SetSmallestFrequency(newFreq);
                return;
            }

            // With a single series, only a frequency less than auto_freq becomes the new smallest;
            // the series is updated either way.
            if (1 == SeriesObjects.Count)
            {
                //if chart has only one series which we're going to change to a smaller freq, it becomes the smallest
                if (newFreq.IsLessThan(auto_freq))
                {
                    _state.SetSmallestFrequency(newFreq);
                }
                series.UpdateIndividualFrequency(newFreq);
                // This branch and the next call Update(null) and return before the forceRefresh
                // check below.
                this.Update(null);
                return;
            }
            else if (newFreq.IsLessThan(auto_freq))
            {
                _state.SetSmallestFrequency(newFreq);
                series.UpdateIndividualFrequency(newFreq);
                this.Update(null);
                return;
            }
            else
            {
                // This branch is reached only when newFreq is not less than auto_freq; the
                // smallest frequency is rechecked when the series was previously finer than the
                // automatic one.
                series.UpdateIndividualFrequency(wanted_freq);
                if (old_freq.IsLessThan(auto_freq))
                {
                    CheckSmallestFrequency();
                }
            }
            // Reached only from the last branch, which does not call Update itself.
            if (forceRefresh)
            {
                RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        public void UpdateAllSeriesFreq(FrequencySetting freq)
        {
            UpdateAllSeriesFreq(freq, true);
        }

        /// <summary>
        /// Each series is updated with forceRefresh false and the chart is refreshed once at the
        /// end, so N series cause one refresh instead of up to N.
        /// </summary>
        public void UpdateAllSeriesFreq(FrequencySetting newFreq, bool doGridColRemoval)
        {
            foreach (ICS_Series series in this.SeriesObjects)
            {
                UpdateIndividualFreq(series.Name, newFreq, doGridColRemoval, false);
            }

            RaiseChartEvent(new RefreshALVATECChart());
        }


        public int GetNumPlots()
        {
            return this.Plots.Count;
        }

        /// <summary>
        /// Looks up the definition for ChartTypeBehaviorKey and applies it; plots get their
        /// behavior before the chart's ChartTypeBehavior and PlotDefinitionDefault are assigned.
        /// </summary>
        private void ApplyCurrentChartTypeBehavior()
        {
            var staticResources = State.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
            var chartType = staticResources.ChartTypeBehaviors.GetChartTypeDefintion(this.ChartTypeBehaviorKey);
            this.UpdatePlotChartTypeBehaviors();
            this.ChartTypeBehavior = chartType.ChartTypeBehavior;
            this.PlotDefinitionDefault = chartType.PlotDefinitionDefault;
        }

        public void UpdatePlotChartTypeBehaviors()
        {
            IList<ICS_Plot> plots = this.Plots;
            for (int i = 0; i < plots.Count; ++i)
            {
                plots[i].ApplyCurrentChartTypeBehavior();
            }
        }

        /// <summary>
        /// Snapshots the current chart type as the chart behavior, each plot's current plot
        /// definition in Plots order, and the default plot definition.
        /// </summary>
        public ChartTypeDefinition GetCurrentChartTypeDefintion()
        {
            IList<PlotDefinition> plotDefinitions = new List<PlotDefinition>();
            foreach (var plot in this.Plots)
            {
                plotDefinitions.Add(plot.GetCurrentChartTypeDefintion());
            }

            return new ChartTypeDefinition(this.ChartTypeBehavior, plotDefinitions, this.PlotDefinitionDefault);
        }

        /// <summary>
        /// Backed by _chartTypeBehaviorKey's Value; only ChangeChartTypeBehavior sets it from this
        /// partial.
        /// </summary>
        public string ChartTypeBehaviorKey
        {
            get
            {
                return this._chartTypeBehaviorKey.Value;
            }
            private set
            {
                this._chartTypeBehaviorKey.Value = value;
            }
        }

        public void ChangeChartTypeBehavior(string behaviorKey)
        {
            Contract.Requires(behaviorKey != null);
            // The key must be stored first because ApplyCurrentChartTypeBehavior looks the
            // definition up by ChartTypeBehaviorKey.
            this.ChartTypeBehaviorKey = behaviorKey;
            this.ApplyCurrentChartTypeBehavior();
        }

        /// <summary>
        /// Handles a pick on the chart: an active drawing tool takes the event and its result is
        /// returned; otherwise a host name parsed from data[3] is passed to a double-clickable
        /// series, or a zoom-out is run on a picked plot when the Zoom tool is active. Every path
        /// except the drawing-tool one returns false.
        /// </summary>
        public bool HandleOnPick(IList<string> data, string plotname, string seriesname)
        {
            DrawingToolsManager dtMgr = GetDrawingToolsManager();
            if (dtMgr.HasActiveTool())
            {
                return dtMgr.HandlePickEvent(data, plotname, seriesname);
            }

            // data[0] is the name of the picked object, so data must hold at least one entry.
            string seriesNameFromClick = data[0];
            string hostName = string.Empty;

            // The host name is the text after the first newline in data[3], starting at the first
            // digit and ending before the next newline. For "Series\n 1234\nrest", the first
            // newline is at 6, the scan stops at 8 on '1', and the substring up to the following
            // newline gives "1234"; without a second newline hostName stays empty.
            if (data.Count >= 4)
            {
                int newLinePos = data[3].IndexOf('\n');
                if (newLinePos != -1)
                {
                    int numPos = newLinePos;
                    while (numPos < data[3].Length && !char.IsDigit(data[3][numPos]))
                    {
                        numPos++;
                    }

                    int nLastNewLine = data[3].Substring(numPos).IndexOf('\n');
                    if (nLastNewLine != -1)
                    {
                        hostName = data[3].Substring(numPos, nLastNewLine);
                    }
                }
            }

            if (!string.IsNullOrEmpty(hostName))
            {
                ICS_Series series = GetSeries(seriesNameFromClick);
                if (series != null && series.IsDoubleClickable)
                {
                    series.HandleOnPick(hostName);
                    // The series handles the pick and false is returned, so the zoom-out path
                    // below is skipped.
                    return false;
                }
            }

            ICS_Plot plot;
            // Only a name that resolves to a plot, with the Zoom tool active, triggers a zoom-out.
            if (TryGetPlot(seriesNameFromClick, out plot) && GetDrawingToolsManager().IsDrawingToolActive(DrawingTools.Zoom))
            {
                // The x-axis object of the plot is addressed by the name FC_<plot name>_X_AXIS,
                // and the DoZoomOut action is run on it before the zoom state is updated.
                this._state.GetChart().ObjectAction(new StringBuilder("FC_").Append(seriesNameFromClick).Append("_X_AXIS").ToString(),
                                        ActionFlags.ACTION_NO_FLAGS, "DoZoomOut", "");
                this.HandleZoomUpdate();
            }

            return false;
        }


        internal ChartBehavior ChartTypeBehavior
        {
            get
            {
                return _chartTypeBehavior.Value;
            }
            set
            {
                _chartTypeBehavior.Value = value;
            }
        }
        internal PlotDefinition PlotDefinitionDefault
        {
            get
            {
                return this._plotDefinitionDefault;
            }
            set
            {
                this._plotDefinitionDefault = value;
            }
        }

        /// <summary>
        /// Searches each top-level series and then that series' comps before moving to the next
        /// series, so a comp series can be returned; returns null when no name matches.
        /// </summary>
        public ICS_Series GetSeries(string name)
        {
            foreach (ICS_Series series in SeriesObjects)
            {
                if (name == series.Name)
                {
                    return series;
                }
                else
                {
                    ICS_CompSeries foundComp = series.GetComps().FirstOrDefault(c => name == c.Name);
                    if (foundComp != null)
                    {
                        return foundComp;
                    }
                }
            }

            return null;
        }

        public void ApplyFdsChartChangeCheckpointXml(string fdsChartXml)
        {
            // Delegates parsing and applying of the chart XML to ChartFormatterUtilities with this
            // chart as the target.
            ChartFormatterUtilities.ApplyFdsChartChangesFromXml(fdsChartXml, this);
        }

        /// <summary>
        /// Applies an attribute through the model series and mirrors the result to the chart;
        /// returns false only when no series or comp has the given name.
        /// </summary>
        public bool SetSeriesAttribute(string seriesName, string attributeName, string attributeValue)
        {
            ICS_Series series = GetSeries(seriesName);
            if (series == null)
            {
                return false;
            }

            var chartWrapper = _state.GetChart();
            // SetAttribute returns every series affected by the change, which may include more
            // than the named one.
            foreach (var targetSeries in series.SetAttribute(attributeName, attributeValue))
            {
                string tempSeriesName = targetSeries.Name;
                string actualAttributeValue;
                // The value pushed to the chart is the one stored in each affected series'
                // attributes, which may differ from attributeValue; series without a stored value
                // are skipped.
                if (targetSeries.ObjectAttributes.TryGetAttributeValue(attributeName, out actualAttributeValue))
                {
                    chartWrapper.SetAttribute(tempSeriesName, SetFlags.SET_NO_FLAGS, attributeName, actualAttributeValue);
                }
            }
            return true;
        }

        /// <summary>
        /// Set while ChangeAxis moves a plot's other series, so the recursive calls it makes do not
        /// each try to move the siblings again.
        /// </summary>
        private bool _changingOtherSeriesAxes;

        /// <summary>
        /// Moves a series to a Y axis and keeps its drawings, plot siblings, Both-axis counters and
        /// other visible series in the plot consistent with the choice, then notifies two-point
        /// drawings on other plots and refreshes. AXIS_AUTO hands the choice back to the plot; any
        /// other value is recorded as a user selection.
        /// </summary>
        public void ChangeAxis(string seriesName, AxisType newAxis)
        {
            ICS_Series series = GetSeries(seriesName);
            ICS_Plot plot = GetParentPlot(seriesName);
            if (series == null || plot == null)
            {
                return;
            }

            if (series != null)
            {
                // Drawing tools attached to the series follow it by recursing with their own
                // names.
                foreach (SeriesDrawingData dd in series.GetDrawingTools())
                {
                    if (dd != null)
                    {
                        string drawingName = dd.Name;
                        this.ChangeAxis(drawingName, newAxis);
                    }
                }

                // When no other series in the plot shares this series' axis, and the other series
                // are not already being moved, every other series in the plot is moved to the new
                // axis too.
                bool bNeedToDetermineAxis = !_changingOtherSeriesAxes && !plot.Series.Any(s => series.Name != s.Name && series.GetAxis() == s.GetAxis());
                if (bNeedToDetermineAxis)
                {
                    // The finally block clears the flag even if a recursive call throws, so later
                    // calls can move siblings again.
                    _changingOtherSeriesAxes = true;
                    try
                    {
                        foreach (var otherSeries in plot.Series)
                        {
                            if (otherSeries.Name != series.Name)
                            {
                                this.ChangeAxis(otherSeries.Name, newAxis);
                            }
                        }
                    }
                    finally
                    {
                        _changingOtherSeriesAxes = false;
                    }
                }
            }

            // Any explicit axis is a user choice; AXIS_AUTO is handled in the else branch.
            if (newAxis != AxisType.AXIS_AUTO)
            {
                if (newAxis == AxisType.AXIS_BOTH)
                {
                    // The state counts Both selections per plot; a count of 1 right after adding
                    // means this is the plot's first one.
                    this._state.AddedUserBothAxis(plot.Name);
                    if (1 == this._state.UserBothAxesPresent(plot.Name))
                    {
                        //first time user put in both toggle, reset any remaining series to single axis (leaving default if not changed)
                        foreach (ICS_Series s in SeriesObjects)
                        {
                            // Only series whose axis was not chosen by the user and that belong to
                            // the same plot are switched to Both temporarily.
                            if (!s.GetAxisSelectionType() && GetParentPlot(s.Name) == plot)
                            {
                                s.TempChangeAxisToBoth();
                            }
                        }
                    }
                }
                else if (series.GetAxis() == (int)AxisType.AXIS_BOTH)
                {
                    this._state.RemovedUserBothAxis(plot.Name);
                    if (this._state.UserBothAxesPresent(plot.Name) == 0)
                    {
                        //remove last toggle, reset series and default
                        foreach (ICS_Series s in SeriesObjects)
                        {
                            //if user-initiated, never override axis
                            //if series plot is same as plot being passed, reset axis
                            if (!s.GetAxisSelectionType() && GetParentPlot(s.Name) == plot)
                            {
                                s.ResetAxisFromBoth();
                            }
                        }
                    }
                }

                // Marks this axis as user-chosen so later automatic resets skip the series.
                series.ChangeAxisSelectionType(true);
                series.SetAxis((int)newAxis, false, false);

                // apply axis choice to indicators, notes
                foreach (ICS_Series targetSeries in SeriesObjects)
                {
                    // Ignore textbox series with "notes" since they can't be changed off of the Primary axis
                    if (targetSeries is SeriesTextBoxSeries)
                    {
                        continue;
                    }

                    // The parent is cast to ICS_Plot, so a non-plot parent throws
                    // InvalidCastException here; a null parent is skipped with a warning.
                    ICS_Plot seriesPlot = (ICS_Plot)targetSeries.Parent;
                    // This shouldn't happen, but does seem to happen at runtime and causes
                    // baffling crashes which are impossible to debug.
                    if (seriesPlot == null)
                    {
                        Log.WarnFormat("ChangeAxis: no parent for series '{0}'", targetSeries.Name);
                        continue;
                    }

                    // if we aren't changing the series, and we are in the right plot, and this series is visible
                    if ((targetSeries.Name != seriesName) &&
                        (plot.Name == seriesPlot.Name) &&
                        (_state.GetChart().GetAttribute<object>(targetSeries.Name, GetFlags.GET_NO_FLAGS, "Visible") != null))
                    {
                        // Other visible series in the same plot are pinned to the axis the chart
                        // currently reports for them, read from OnYAxis.
                        string axis = _state.GetChart().GetAttribute<string>(targetSeries.Name, GetFlags.GET_NO_FLAGS, "OnYAxis");
                        int nAxis = 0;
                        // A plain Y maps to the side opposite the primary axis position: with the
                        // primary axis on the left, the series gets AXIS_RIGHT.
                        if (axis == "Y")
                        {
                            nAxis = (_state.GetIcsChart().PrimaryYAxisPosition == YAxisPosition.Left ? (int)AxisType.AXIS_RIGHT : (int)AxisType.AXIS_LEFT);
                        }
                        else
                        {
                            // Otherwise the leading character is dropped and the rest parsed as a
                            // number; if parsing fails, TryParse leaves nAxis at 0.
                            axis = axis.Substring(1, axis.Length - 1);
                            Int32.TryParse(axis, out nAxis);
                            // A parsed AXIS_RIGHT is mapped through the primary axis position:
                            // with the primary on the left it becomes AXIS_LEFT, otherwise it
                            // stays AXIS_RIGHT.
                            if (nAxis == (int)AxisType.AXIS_RIGHT)
                            {
                                nAxis = (_state.GetIcsChart().PrimaryYAxisPosition == YAxisPosition.Left ? (int)AxisType.AXIS_LEFT : (int)AxisType.AXIS_RIGHT);
                            }
                        }

                        // The current placement is recorded as user-chosen so it is kept when the
                        // plot recomputes axes.
                        targetSeries.ChangeAxisSelectionType(true);
                        targetSeries.SetAxis(nAxis, false, false);
                    }
                }

                // Only a volume series on a volume plot triggers outlier handling.
                if (series is ICS_VolumeSeries)
                {
                    var volumePlot = plot as ICS_VolumePlot;
                    volumePlot?.HandleOutliers();
                }
            }
            else
            {
                // Returning to auto from Both decreases the plot's counter, with the same reset as
                // the explicit-axis path when it reaches 0.
                if (series.GetAxis() == (int)AxisType.AXIS_BOTH)
                {
                    this._state.RemovedUserBothAxis(plot.Name);
                    if (this._state.UserBothAxesPresent(plot.Name) == 0)
                    {
                        //remove last toggle, reset series and default
                        foreach (ICS_Series s in SeriesObjects)
                        {
                            //if user-initiated, never override axis
                            //if series plot is same as plot being passed, reset axis
                            if (!s.GetAxisSelectionType() && GetParentPlot(s.Name) == plot)
                            {
                                s.ResetAxisFromBoth();
                            }
                        }
                    }
                }

                // Clears the user flag so the plot may choose the axis again.
                series.ChangeAxisSelectionType(false);
                // The series takes Both when the plot still has user Both selections; with exactly
                // one, every other non-user series in the plot is switched as well.
                if (1 == this._state.UserBothAxesPresent(plot.Name))
                {
                    //first time user put in both toggle, reset any remaining series to single axis (leaving default if not changed)
                    foreach (ICS_Series s in SeriesObjects)
                    {
                        //if user-initiated, never override axis
                        //if series plot is same as plot being passed, reset axis
                        if (!s.GetAxisSelectionType() && GetParentPlot(s.Name) == plot)
                        {
                            s.TempChangeAxisToBoth();
                        }
                    }
                }
                else if (this._state.UserBothAxesPresent(plot.Name) != 0)
                {
                    series.TempChangeAxisToBoth();
                }
                else
                {
                    DrawingSeries ds = series as DrawingSeries;
                    if (ds != null && ds.IsTickerBasedTool())
                    {
                        // Don't reset the axis, the remove drawing will not update the PointsManager before ValidateSeries (Center Axis is incorrect)
                        return;
                    }
                    else
                    {
                        // With no Both selections left, the plot decides the placement for the
                        // series' axis group.
                        string axisPlace = plot.GetAxisPlacement(series.GetAxisGroup(), series);

                        int nAxis = (int)BelreVo.Platform.Application.ICS.General.AxisType.AXIS_LEFT;
                        // AXIS_LEFT stays only when axisPlace is null or empty, because TryParse
                        // is then skipped; a failed parse writes 0 into nAxis.
                        if (!String.IsNullOrEmpty(axisPlace) && Int32.TryParse(axisPlace, out nAxis))
                        {
                            // Any parsed value above AXIS_RIGHT is treated as Both.
                            if (nAxis > (int)BelreVo.Platform.Application.ICS.General.AxisType.AXIS_RIGHT)
                                nAxis = (int)BelreVo.Platform.Application.ICS.General.AxisType.AXIS_BOTH;
                        }

                        series.SetAxis(nAxis, false, false);
                    }
                }

                if (series is ICS_VolumeSeries)
                {
                    // A volume series returning to auto triggers a full plot update instead of
                    // outlier handling.
                    plot.Update(null);
                }
            }

            // Two-point drawing series whose parent plot differs from this plot are notified, so
            // drawings pinned to a moved series can follow it.
            var drawingSeriesOnOtherPlots = GetAllSeries().OfType<TwoPointDrawingSeries>()
                    .Where(dd => (this.GetSeries(dd.Name).Parent as ICS_Plot)?.Name != plot.Name);
            foreach (var drawingData in drawingSeriesOnOtherPlots.Select(dd => (TwoPointTickerBasedDrawingData)dd.DrawingData))
            {
                ((TwoPointDrawingSeries)this.GetSeries(drawingData.Name)).OnPinnedSeriesChangedAxis();
            }

            // One refresh closes every path that reaches the end, including each recursive call.
            this.RaiseChartEvent(new RefreshALVATECChart());
        }

        public AlternatingBackgroundData AlternatingBackground
        {
            get
            {
                return _alternatingBackground.Value;
            }
            set
            {
                // The contract requires a non-null value.
                Contract.Requires(value != null);
                _alternatingBackground.Value = value;
            }
        }

        /// <summary>
        /// Returns SeriesObjects as is, without walking the plots.
        /// </summary>
        public IEnumerable<ICS_Series> GetAllPrimarySeries()
        {
            return SeriesObjects;
        }

        /// <summary>
        /// Walks every plot's Series into a new list, skipping null entries, so the result reflects
        /// plot membership at the time of the call.
        /// </summary>
        public IEnumerable<ICS_Series> GetAllSeries()
        {
            var allSeries = new List<ICS_Series>();

            foreach (ICS_Plot plot in Plots)
            {
                foreach (ICS_Series series in plot.Series)
                {
                    if (series != null)
                    {
                        allSeries.Add(series);
                    }
                }
            }

            return allSeries;
        }

        public void ClearIdVariables()
        {
            // Clears these four named variables in the state before the primary identifiers are
            // marked empty.
            var variables = new[] { "varID", "varREL_BM", "varID_NAME", "varREL_BM_NAME" };
            this._state.ClearVariables(variables);
            this.SetPrimaryIdentifiersState(IdentifiersState.Empty, false);
        }

        protected virtual void OnSeriesCollectionUpdated()
        {
            // Recomputes whether the chart can accept identifiers after the series set changes.
            this._canAcceptIdentifiers.Recompute();
        }

        public event SeriesCollectionUpdatedHandler SeriesCollectionUpdated;

        internal void RaiseSeriesCollectionUpdated()
        {
            // Does nothing when no handler is subscribed.
            SeriesCollectionUpdated?.Invoke();
        }

        public void SetXLabelModeManual(bool bManual)
        {
            // Only stores the flag; nothing here applies it.
            m_bOverriddenlXLabel = bManual;
        }

        public void ChangePlotGaps(bool showGap, bool wantRefresh)
        {
            foreach (ICS_Plot plot in Plots)
            {
                // Each plot's gap setting is changed before a single optional refresh.
                plot.SetPlotGap(showGap);
            }
            if (wantRefresh)
            {
                RaiseChartEvent(new RefreshALVATECChart());
            }
        }

        public void SetDrawingToolsSnapMode()
        {
            bool snapMouseToSeries = this._state.Wrapper.EffectiveSetSnapMouseToSeries;
            // The same value is stored as a user attribute and sent to the chart, so the model and
            // the chart agree.
            this.ObjectAttributes.ChangeUserAttribute("SnapMouseToSeries", snapMouseToSeries.ToString());
            this._state.GetChart().SetAttribute("", SetFlags.SET_NO_FLAGS, "SnapMouseToSeries", snapMouseToSeries.ToString());
        }

        /// <summary>
        /// Returns the drawing tools manager shared through the chart state.
        /// </summary>
        public DrawingToolsManager GetDrawingToolsManager()
        {
            return _state.TheDrawingToolsManager;
        }

        /// <summary>
        /// Returns the first plot in Plots order whose child names, including those from the true
        /// argument, contain seriesName; null when none does.
        /// </summary>
        public ICS_Plot GetParentPlot(string seriesName)
        {
            foreach (ICS_Plot plot in Plots)
            {
                foreach (string name in plot.GetChildrenNames(true))
                {
                    if (name == seriesName)
                    {
                        return plot;
                    }
                }
            }

            return null;
        }

        protected virtual void UpdateSeriesBeforeRequestForFetch(ICS_Series newSeries, ICS_Plot parentPlot)
        {
            // Default hook: a new series takes the chart's PrimaryTicker before its data is
            // fetched; overrides may replace this.
            newSeries.SetTicker(this.PrimaryTicker);
        }
    }
}
