/*
 * Holds one chart styleset as an XML document, turns its name=value attribute entries into default
 * maps for the chart, plots and series, and sets crosshair and crosshair-tooltip attributes from
 * the state's wrapper settings. InitStyleset loads the XML, lets the shared ICS_State read
 * information from it, styles the chart, applies crosshair styling and raises a refresh event. The
 * Set*Default methods fill dictionaries the caller supplies and skip the forbidden crosshair keys;
 * only SetChartDefault applies its map to the chart itself. A crosshair tooltip is an X-value
 * line, then every plot's tooltip, then annotation markup for each series.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Utilities;

using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core.Logging;
using System.Collections.Concurrent;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Keeps a reference to ICS_State, which every method here uses for chart access, the XPath
    /// namespace manager, the wrapper's crosshair settings and the series frequencies.
    /// </summary>
    public class ICS_Styleset
    {
        private ICS_State _state;
        private string _name;
        private XmlDocument _xml;
        private HashSet<string> _forbiddenStyles;
        /// <summary>
        /// True only after the most recent Load succeeded; InitStyleset sets it to false before
        /// each load.
        /// </summary>
        private bool _loadedCorrectly;

        /// <summary>
        /// Placeholders: {0} is the visible label, {1} the property name, {2} the dimension and {3}
        /// the object name; {3} is used twice, because the index attribute nests a second
        /// FDSProperty that reads the crosshair index of the same object.
        /// </summary>
        private const string DefaultTooltipFormat = "{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n";

        public ICS_Styleset(ICS_State state, string name)
        {
            _state = state;
            _name = name;
            _loadedCorrectly = false;
            _xml = new XmlDocument();
            _xml.XmlResolver = null;        // Security: DTD processing can include external resources.

            // Styleset entries with these names are never copied into any defaults map by
            // StoreDefaults; crosshair state is written by CrosshairsStylesChange from the wrapper
            // instead.
            _forbiddenStyles = new HashSet<string> { "CrosshairsDrawMarker",
                                         "CrosshairsShowHorizontal", 
                                         "CrosshairsShowVertical", 
                                         "CrosshairsSnapToSeries", 
                                         "CrosshairsEnabled"};
        }

        /// <summary>
        /// Returns the same instance this styleset loads into, so a caller holding it sees later
        /// reloads, and its edits change this styleset.
        /// </summary>
        public XmlDocument GetXml()
        {
            return _xml;
        }

        public bool DidILoadCorrectly()
        {
            return _loadedCorrectly;
        }

        /// <summary>
        /// Exact, case-sensitive lookup, because the set uses the default string comparer.
        /// </summary>
        public bool AmIForbidden(string styleName)
        {
            return _forbiddenStyles.Contains(styleName);
        }

        /// <summary>
        /// A malformed stream surfaces as the FormatException thrown by SetStylesetXML, which
        /// leaves this method before the refresh event is raised.
        /// </summary>
        public void InitStyleset(MemoryStream xml)
        {
            _loadedCorrectly = false;
            // Order: the state first reads the new styleset, then the chart is styled, then
            // crosshair styling runs, so its attribute writes come after whatever StylizeMe sets.
            if (SetStylesetXML(xml))
            {
                _state.ExtractInfoFromStyleset();
                _state.GetIcsChart().StylizeMe(true);
                DoCrosshairStyling();
            }
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// XmlDocument.Load replaces the document's previous content. On success this returns true;
        /// a malformed document is rethrown as FormatException, with the XmlException as its inner
        /// exception, after the loaded flag is cleared.
        /// </summary>
        public bool SetStylesetXML(MemoryStream xml)
        {
            try
            {
                _xml.Load(xml);
                _loadedCorrectly = true;
            }
            catch (XmlException ex)
            {
                _loadedCorrectly = false;
                throw new FormatException("Could not read styleset xml.", ex);
            }
            return _loadedCorrectly;
        }

        #region Default Setting

        /// <summary>
        /// Reads every child node of node directly, not through the FDSAppAttributes/Attr path the
        /// plot and series defaults use, then writes the finished map to the chart root.
        /// </summary>
        public void SetChartDefault(XmlNode node, Dictionary<string, string> defs)
        {
            StoreDefaults(node.ChildNodes, defs);
            // Set after StoreDefaults, so this value replaces any SeriesColorCycle the styleset
            // supplies.
            defs["SeriesColorCycle"] = "16";
            _state.GetChart().SetAttributes("", SetFlags.SET_ROOT_FLAG, defs);
        }

        /// <summary>
        /// Only fills defs; applying the map to a plot is left to the caller. Values from the
        /// styleset win over the fallbacks added below.
        /// </summary>
        public void SetPlotDefault(XmlNode node, IDictionary<string, string> defs)
        {
            XmlNodeList nl = node.SelectNodes("fdsch:FDSAppAttributes/fdsch:Attr", _state.GetNamespaceManager());
            if (nl != null)
            {
                StoreDefaults(nl, defs);
            }

            // A fallback is added only for a missing key: with a styleset entry XZoomGroup=2 the
            // map keeps "2"; with no entry it gets "1".
            if (!defs.ContainsKey("CrosshairsDrawOnPlot"))
            {
                AddToDefaultMap(defs, "CrosshairsDrawOnPlot", "True");
            }
            if (!defs.ContainsKey("XZoomGroup"))
            {
                AddToDefaultMap(defs, "XZoomGroup", "1");
            }
            if (!defs.ContainsKey("XAutomaticHolidayDetection"))
            {
                AddToDefaultMap(defs, "XAutomaticHolidayDetection", "True");
            }
            // The on-axis crosshair label defaults follow the same rule and never replace a key
            // that is already present.
            foreach (var onAxisDefs in General.OnAxisCrosshairsAttributesHelper.GetOnAxisCrosshairLabelDefaultAttributes())
            {
                if (!defs.ContainsKey(onAxisDefs.Key))
                {
                    AddToDefaultMap(defs, onAxisDefs.Key, onAxisDefs.Value);
                }
            }
        }

        /// <summary>
        /// Registers each FDSSeries element as a style section under its ID attribute, then stores
        /// the Attr entries into defs the same way SetPlotDefault does.
        /// </summary>
        public void SetSeriesDefault(XmlNode node, Dictionary<string, string> defs)
        {
            XmlNodeList nl = node.SelectNodes("fdsch:FDSAppAttributes/fdsch:FDSSeries", _state.GetNamespaceManager());
            foreach (XmlNode series in nl)
            {
                if (series.NodeType == XmlNodeType.Element)
                {
                    var e = series as XmlElement;
                    if (e != null)
                    {
                        string id = e.GetAttribute("ID");
                        if (id != null)
                        {
                            _state.AddStyleSection(id, e);
                        }
                    }
                }
            }
            // Reuses nl for the second query; these name=value entries go to defs and are not tied
            // to any one FDSSeries section.
            nl = node.SelectNodes("fdsch:FDSAppAttributes/fdsch:Attr", _state.GetNamespaceManager());
            if (nl != null)
            {
                StoreDefaults(nl, defs);
            }
        }
        #endregion Default Setting

        #region Styling
        
        /// <summary>
        /// point and track compare the same enum value, so at most one of them is true on any call.
        /// </summary>
        public void DoCrosshairStyling()
        {
            bool point = _state.Wrapper.CrosshairMarkerStyle == CrosshairsMarkerStyle.MOUSE_POINTER;
            bool track = _state.Wrapper.CrosshairMarkerStyle ==  CrosshairsMarkerStyle.TRACKBALL;
            bool cross = _state.Wrapper.Crosshair;
            bool snap = _state.Wrapper.SnapToSeries;
            bool enabled = _state.Wrapper.IsCrosshairActive;
            bool tooltip = _state.Wrapper.ShowCrosshairTooltip;
            CrosshairsStylesChange(enabled, track, cross, snap, point, tooltip);
        }

        /// <summary>
        /// Writes an empty CrosshairsTooltipText to the chart object addressed by the empty name,
        /// using SET_NO_FLAGS.
        /// </summary>
        public void ClearCrosshairsTooltip()
        {
            _state.GetChart().SetAttribute<string>("", SetFlags.SET_NO_FLAGS, "CrosshairsTooltipText", "");
        }

        /// <summary>
        /// Rebuilds the text from the current series, plots and annotations, so it reflects only
        /// what exists at the time of the call.
        /// </summary>
        public void UpdateCrosshairsTooltip()
        {
            _state.GetChart().SetAttribute<string>("", SetFlags.SET_NO_FLAGS, "CrosshairsTooltipText", GenerateCrosshairsTooltip());
        }

        #endregion Styling

        #region Helper Methods

        /// <summary>
        /// Each element's InnerText must have the form name=value. Elements that are not XML
        /// elements, such as comments or whitespace, are ignored.
        /// </summary>
        public void StoreDefaults(XmlNodeList nodelist, IDictionary<string, string> defs)
        {
            foreach (XmlNode node in nodelist)
            {
                if (node.NodeType == XmlNodeType.Element)
                {
                    string attrString = node.InnerText;
                    // Splits at the first '=', so "Format=a=b" gives name "Format" and value
                    // "a=b".
                    int pivot = attrString.IndexOf('=');
                    if (pivot == -1)
                    {
                        AtlasLogger.Warn(String.Format("Styleset {0} encountered an incorrectly formatted attribute+value string: {1}",
                            _name,
                            attrString));
                        // A string with no '=' logs a warning and ends the whole loop: entries
                        // already stored stay in defs, and the later nodes in the list are not
                        // read.
                        return;
                    }

                    string attrName = attrString.Substring(0, pivot);
                    // A trailing '=' gives an empty value: "ToolTips=" stores ToolTips as "".
                    string attrValue = pivot < (attrString.Length - 1) ? attrString.Substring(pivot + 1) : string.Empty;

                    if (!AmIForbidden(attrName))
                    {
                        // The indexer overwrites, so when a name appears twice the later entry
                        // wins, and it also replaces any value defs already held.
                        defs[attrName] = attrValue;
                    }
                }
            }
        }

        /// <summary>
        /// Never replaces an existing key, so values already in the map take priority over the one
        /// passed here.
        /// </summary>
        private void AddToDefaultMap(IDictionary<string, string> defs, string key, string value)
        {
            if (!defs.ContainsKey(key))
            {
                defs[key] = value;
            }
        }
        #endregion Helper Methods

        #region Crosshair Hepler Methods

        /// <summary>
        /// When crosshairs are off, only the enabled, tooltip and interactivity attributes are
        /// built and applied to the chart. The snap mode is still set either way.
        /// ToolTips is the inverse of the crosshair tooltip, so the two kinds of tooltip are not
        /// shown at the same time.
        /// </summary>
        private void CrosshairsStylesChange(bool on, bool track, bool cross, bool snap, bool pointer, bool tooltipEnabled)
        {
            const string trueString = "True";
            const string falseString = "False";
            List<string> cs = new List<string>();
            // Every entry is a name=value string; the whole list is applied to the chart root in
            // one SetAttributes call after it is built.
            cs.Add("CrosshairsEnabled=" + (on ? trueString : falseString));
            cs.Add("CrosshairsTooltipEnabled=" + tooltipEnabled.ToString());
            cs.Add("ToolTips=" + (!tooltipEnabled).ToString());
            cs.Add("InteractivityWithoutToolTips=" + (on ? trueString : falseString));

            _state.GetIcsChart().SetDrawingToolsSnapMode();

            if (on)
            {
                // A marker is drawn only for trackball or mouse-pointer style; with plain
                // crosshair style no marker size or style is written.
                cs.Add("CrosshairsDrawMarker=" + ((track || pointer) ? trueString : falseString));
                // The trackball branch is checked first, so it would win if both flags were set;
                // DoCrosshairStyling never sets both.
                if (track)
                {
                    const string trackMarkerStyle = "1";
                    const string trackMarkerSize = "5";
                    
                    cs.Add("CrosshairsMarkerSize=" + trackMarkerSize);
                    cs.Add("CrosshairsMarkerStyle=" + trackMarkerStyle);
                }
                else if (pointer)
                {
                    const string pointerMarkerStyle = "14";
                    const string pointerMarkerSize = "20";
                    
                    cs.Add("CrosshairsMarkerSize=" + pointerMarkerSize);
                    cs.Add("CrosshairsMarkerStyle=" + pointerMarkerStyle);
                }

                cs.Add("CrosshairsShowHorizontal=" + (cross ? trueString : falseString));
                cs.Add("CrosshairsShowVertical=" + (cross ? trueString : falseString));

                if (snap)
                {
                    // The snap series naming runs before the snap attributes go into the batch,
                    // and the batch is only applied at the end of the method.
                    _state.GetIcsChart().DoCrosshairSnapSeriesNaming();
                    cs.Add("CrosshairsSnapXToSeries=True");
                    cs.Add("CrosshairsSnapYToSeries=True");
                }
                else
                {
                    // Without snapping, CrosshairsSnapToSeries is written with an empty value.
                    cs.Add("CrosshairsSnapToSeries=");
                }

                if (tooltipEnabled)
                {
                    // Tooltip text is built only when crosshairs are on and the tooltip is
                    // enabled; in every other case the tooltip text already set on the chart is
                    // not touched here.
                    cs.Add("CrosshairsTooltipText=" + GenerateCrosshairsTooltip());
                }
            }

            _state.GetChart().SetAttributes("", SetFlags.SET_ROOT_FLAG, cs);

            // After the root batch, each plot in GetPlotList is written one at a time with the
            // on/off value.
            foreach (var p in _state.GetIcsChart().GetPlotList())
            {
                string plotName = p.Name;
                _state.GetChart().SetAttribute<string>(plotName, SetFlags.SET_NO_FLAGS, "CrosshairsDrawOnPlot=", (on ? trueString : falseString));
            }
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// Builds the date line from the first series, in the order GetAllSeries returns them,
        /// whose frequency equals the smallest frequency in use.
        /// </summary>
        private string GenerateXValueTooltip()
        {
            var seriesCollection = _state.GetIcsChart().GetAllSeries();
            var topFreq = _state.GetSmallestFrequency();
            // An Automatic setting is resolved to the state's automatic frequency on both sides,
            // so an Automatic series matches a top frequency that resolves to the same value.
            if (topFreq == FrequencySetting.Automatic)
            {
                topFreq = _state.GetAutomaticFrequency();
            }

            foreach (var series in seriesCollection)
            {
                var seriesFreq = series.Frequency;
                if (seriesFreq == FrequencySetting.Automatic)
                {
                    seriesFreq = _state.GetAutomaticFrequency();
                }
                if (seriesFreq == topFreq)
                {
                    // Returns at the first match; later series with the same frequency add no
                    // further line.
                    return GetFormattedXValueTooltip(series) + "\n";
                }
            }
            // No matching series (or no series at all) gives no date line, and the tooltip then
            // starts with the plot tooltips.
            return string.Empty;
        }

        /// <summary>
        /// An explicit tooltip attribute on the X data source is returned unchanged. Otherwise the
        /// series' TooltipHeader, or DefaultTooltipFormat if that is null or empty, is filled with
        /// the date placeholders.
        /// </summary>
        private string GetFormattedXValueTooltip(ICS_Series series)
        {
            string tooltipAttribute;
            // When this attribute is set it replaces the formatted header completely.
            if (series.GetDefaultPrimaryDataSource().X.ObjectAttributes.TryGetAttributeValue(
                FdsChartConstants.TooltipText,
                out tooltipAttribute))
            {
                return tooltipAttribute;
            }

            var sb = string.Empty;
            var tooltipFormat = series.GetDefaultSeriesInfo().Behavior.TooltipHeader;
            if (string.IsNullOrEmpty(tooltipFormat))
            {
                tooltipFormat = DefaultTooltipFormat;
            }

            // For series "S1" and the default format this gives "Date: <FDSProperty
            // name="FDSDataX" dimension="0" object="S1" index="...">" followed by a newline. A
            // custom TooltipHeader may use only placeholders {0} to {3}; a higher index makes
            // string.Format throw FormatException.
            sb = string.Format(tooltipFormat,
                               "Date",
                               "FDSDataX",
                               0,
                               series.Name);
            return sb;
        }

        /// <summary>
        /// Keys of the annotation list are looked up as series names. Only entries whose key
        /// resolves to an existing series add markup, one block per annotation, in list order.
        /// </summary>
        private string GenerateAnnotationTooltip()
        {
            string sb = string.Empty;
            var allAnnotations = _state.GetIcsChart().GetAnnotationList();
            bool madeAnnotationSection = false;
            foreach (var pair in allAnnotations)
            {
                if (_state.GetIcsChart().GetSeries(pair.Key) != null)
                {
                    // The heading is added only if at least one entry with a matching series has
                    // annotations; entries without a matching series never set it.
                    madeAnnotationSection = madeAnnotationSection || pair.Value.Count > 0;
                    // Builds nested FDSIf/FDSMath/FDSProperty markup for the annotation's own
                    // seriesName. It reads that series' FDSLabel, its crosshair index, its X value
                    // and its data label, and tests the data label for the text "Click to".
                    Func<ICS_Annotation, string> doAnnotation = delegate(ICS_Annotation annotation)
                                                                {
                                                                    var seriesName = annotation.seriesName;
                                                                    StringBuilder altSB = new StringBuilder();
                                                                    altSB.Append("\n\n<FDSIf COND=\"<FDSMath OP=\"S_EQ\" L=\"ERROR\" R=\"<FDSMath OP=\"S_LEFT\" STR=\"<FDSProperty name=\"FDSLabel\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\" COUNT=\"5\">\">\" TRUE=\"\" FALSE=\"<FDSIf COND=\"<FDSMath OP=\"GT\" L=\"0\" R=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\">\" TRUE=\"\" FALSE=\"<FDSProperty name=\"FDSLabel\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\n<FDSProperty name=\"FDSDataX\" object=\"").Append(seriesName);
                                                                    altSB.Append("\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\">\n<FDSIf COND=\"<FDSMath OP=\"GT\" L=\"0\" R=\"<FDSMath OP=\"S_FIND\" FIND=\"Click to\" STR=\"<FDSProperty name=\"FDSDataLabel\" object=\"").Append(seriesName);
                                                                    altSB.Append("\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\" >\">\">\" TRUE=\"<FDSProperty name=\"FDSDataLabel\" object=\"").Append(seriesName);
                                                                    altSB.Append("\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\" >\" FALSE=\"<FDSMath OP=\"S_LEFT\" COUNT=\"<FDSMath OP=\"S_FIND\" FIND=\"Click to\" STR=\"<FDSProperty name=\"FDSDataLabel\" object=\"").Append(seriesName);
                                                                    altSB.Append("\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\" >\">\" STR=\"<FDSProperty name=\"FDSDataLabel\" object=\"").Append(seriesName);
                                                                    altSB.Append("\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"").Append(seriesName);
                                                                    altSB.Append("\">\" >\">\">\">\">");
                                                                    return altSB.ToString();
                                                                };
                    // The blocks are joined with no separator; each block already starts with its
                    // own line breaks.
                    var aggregateSB = pair.Value.Select(doAnnotation).ToList();
                    if (aggregateSB.Any())
                    {
                        sb += String.Concat(aggregateSB);
                    }
                }
            }

            if (madeAnnotationSection)
            {
                // The heading goes in front of all blocks, so it appears once, however many series
                // contribute.
                sb = "\nAnnotations:" + sb;
            }
            return sb;
        }

        /// <summary>
        /// Example: a date line "D\n", plots with tooltips "A" and "B" and no annotations give
        /// "D\nA\nB". With no matching series the date part is empty.
        /// </summary>
        private string GenerateCrosshairsTooltip()
        {
            string xValueToolTip = GenerateXValueTooltip();

            var plots = _state.GetIcsChart().GetPlotList();
            // Plot tooltips are joined by "\n", with no trailing newline; annotation markup is
            // appended directly after the last one.
            var dataToolTips = string.Join("\n",
                                           plots.Select(plot => plot.Tooltip).ToArray());

            string annotationToolTip = GenerateAnnotationTooltip();

            string s = xValueToolTip + dataToolTips + annotationToolTip;
            return s;
        }
        #endregion Crosshair Hepler Methods
    }
}
