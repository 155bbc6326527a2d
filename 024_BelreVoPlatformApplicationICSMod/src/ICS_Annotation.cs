/*
 * Represents one annotation attached either to a chart series or to a plot, covering its whole
 * lifetime from building its query formula to removing its chart objects. The constructor keeps a
 * deep copy of the selection and builds a formula template with date placeholders. RequestUpdate
 * resolves that template from the shared state and adds it to a request group. ProcessUpdate reads
 * the XML result back, renames each returned series through createUniqueName, attaches parent
 * information and passes the XML to the chart. Original IDs of inserted series are kept in
 * m_added_series so RemoveMeFromChart can rebuild their names and delete them. Update runs
 * request, fetch and process in that order for a single annotation.
 */
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using log4net;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security;
using System.Xml;

namespace BelreVo.Platform.Application.ICS.Model
{
    [SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses", Justification = "Static method is called in ICS package, but not our assembluy.")]
    [SuppressMessage("StyleCop.CSharp.SpacingRules", "SA1002:SemicolonsMustBeSpacedCorrectly", Justification = "Reviewed.")]

    public class ICS_Annotation
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ICS_Annotation));
        /// <summary>
        /// Index into the static resource manager's annotation tables. It selects the label, the
        /// code name and the predefined filters.
        /// </summary>
        private int m_iAnnotId;
        private bool m_bPlotAnnot;
        /// <summary>
        /// Formula template that still contains varSD and varED. It is built once in the
        /// constructor and never changes.
        /// </summary>
        private string m_sOriginalFQLCode = string.Empty;
        /// <summary>
        /// Formula resolved by the last RequestUpdate. ProcessUpdate must use this exact text to
        /// find its result, so it has to run after RequestUpdate.
        /// </summary>
        private string m_sFetchedFQLCode = string.Empty;

        private string m_sParentName = string.Empty;
        private string m_sParentPlot = string.Empty;
        private string m_sAnnotName = string.Empty;
        private string m_sAnnotLabel = string.Empty;

        /// <summary>
        /// Original, unprefixed IDs of series returned in the annotation XML. Updates append to it
        /// without checking for duplicates, and only RemoveMeFromChart empties it.
        /// </summary>
        private System.Collections.Generic.List<string> m_added_series = new System.Collections.Generic.List<string>();
        private SelectedAnnotation m_selectedAnnot;
        private ICS_State m_pState;
        public bool IsActive
        {
            get;
            set;
        }

        public string OriginalFQLCode => m_sOriginalFQLCode;

        public string FetchedFQLCode => m_sFetchedFQLCode;
        public string ParentName => m_sParentName;
        /// <summary>
        /// This returns the parent plot; for a plot annotation it equals the parent name, but for
        /// a series annotation they can differ.
        /// </summary>
        public string ParentPlot => m_sParentPlot;
        public string AnnotName => m_sAnnotName;
        public string AnnotLabel => m_sAnnotLabel;

        public int AnnotID => m_iAnnotId;

        public bool IsPlotAnnot => m_bPlotAnnot;
        public SelectedAnnotation selectedAnnot => m_selectedAnnot;

        public string seriesName
        {
            // The uppercased label run through createUniqueName. With an empty filter and no
            // arguments this gives, for example, "S1:EARN:EARNINGS::".
            get { return createUniqueName(ConvertEnumToLabelString(m_iAnnotId).ToUpper(CultureInfo.InvariantCulture)); }
        }

        /// <summary>
        /// Joins five colon-separated parts: parent plot (plot annotation) or parent series, code
        /// name, the given name, the escaped filter and the escaped comma-joined arguments. For
        /// parent "S1", code "EARN", name "X", filter "a&lt;b" and args ["1","2"], the result is
        /// "S1:EARN:X:a&amp;lt;b:1,2".
        /// </summary>
        public string createUniqueName(string name)
        {
            string uniqueName;
            if (m_bPlotAnnot)
            {
                // SeriesName is known once we get the XML back and we update the Series ID with InternalSeriesName
                uniqueName = string.Format("{0}:{1}:{2}:{3}:{4}", m_sParentPlot, m_sAnnotName, name, SecurityElement.Escape(selectedAnnot.Filter), SecurityElement.Escape(string.Join(",", selectedAnnot.Arguments.ToArray())));
            }
            else
            {
                // SeriesName is known once we get the XML back and we update the Series ID with InternalSeriesName
                uniqueName = string.Format("{0}:{1}:{2}:{3}:{4}", m_sParentName, m_sAnnotName, name, SecurityElement.Escape(selectedAnnot.Filter), SecurityElement.Escape(string.Join(",", selectedAnnot.Arguments.ToArray())));
            }

            return uniqueName;
        }

        public ICS_Annotation(ICS_State state, string parentName, string parentPlotName, SelectedAnnotation annot)
        {
            m_pState = state;

            // Add Enum Values
            m_iAnnotId = annot.AnnotID;
            m_sParentName = parentName;
            m_sAnnotLabel = ConvertEnumToLabelString(annot.AnnotID);
            m_sAnnotName = ConvertEnumToCodeString(annot.AnnotID, m_pState.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>());
            m_sParentPlot = parentPlotName;

            // The deep copy keeps later changes to the caller's selection from changing this
            // annotation's names or formula.
            m_selectedAnnot = Util.DeepClone(annot);

            // An annotation counts as a plot annotation exactly when its parent name equals the
            // parent plot name. Both branches build the same formula and differ only in the flag.
            if (parentName == parentPlotName)
            {
                m_bPlotAnnot = true;
                // The template takes the shape
                // FDSCHART_ANNOTATION_XML2('code','label',varSD,varED,'filter','checks','arg1',...).
                // With no arguments it ends as ...'filter','checks');
                m_sOriginalFQLCode = "FDSCHART_ANNOTATION_XML2('" + m_sAnnotName + "','" + m_sAnnotLabel + "',varSD,varED,'" + selectedAnnot.Filter + "','" + selectedAnnot.Checks;

                annot.Arguments.ForEach(a => m_sOriginalFQLCode += "','" + a);
                m_sOriginalFQLCode += "');";

            } else {
                m_bPlotAnnot = false;
                m_sOriginalFQLCode = "FDSCHART_ANNOTATION_XML2('" + m_sAnnotName + "','" + m_sAnnotLabel + "',varSD,varED,'" + selectedAnnot.Filter + "','" + selectedAnnot.Checks;
                annot.Arguments.ForEach(a => m_sOriginalFQLCode += "','" + a);
                m_sOriginalFQLCode += "');";
            }
        }

        /// <summary>
        /// Runs request, fetch and process on a private group. Callers sharing one group across
        /// several annotations must keep the same order.
        /// </summary>
        public void Update()
        {
            DataRequestGroup fqlRequest = new DataRequestGroup();
            RequestUpdate(fqlRequest);
            m_pState.DataFetcher.Execute(fqlRequest);
            ProcessUpdate(fqlRequest);
        }

        public void RequestUpdate(DataRequestGroup fqlRequest)
        {
            var dict = new TernarySearchTree<string>(false);
            dict.Insert("varSD", m_pState.StartDate.GetFqlCompliantString());
            dict.Insert("varED", m_pState.EndDate.GetFqlCompliantString());
            // Frequency comes from a state variable, while the dates come from the state's start
            // and end dates.
            dict.Insert("varFRQ", m_pState.GetVariable("varFRQ"));

            m_sFetchedFQLCode = FqlUtils.ReplaceValues(m_sOriginalFQLCode, dict);

            // The request is keyed by the parent series' ticker, or by an empty string when that
            // series cannot be found.
            fqlRequest.AddRequest(new FqlRequest(GetTicker(), m_sFetchedFQLCode));
        }

        public void ProcessUpdate(DataRequestGroup fqlRequest)
        {
            if (m_bPlotAnnot)
            {
                ProcessPlotAnnotUpdate(fqlRequest);
            }
            else
            {
                ProcessSeriesAnnotUpdate(fqlRequest);
            }

            // Styling applies only to series annotations that returned a non-empty result. Every
            // setter targets the renamed series given by seriesName.
            if (!string.IsNullOrEmpty(fqlRequest.GetResult(new FqlRequest(GetTicker(), m_sFetchedFQLCode)).FirstOrDefault().ToString())
                && (!m_bPlotAnnot)
                )
            {
                setColor();
                setSize();
                setMarkerType();
                setTextColor();
                setTextSize();
                setText();
            }
        }

        private void setTextColor()
        {
            m_pState.GetChart().SetAttribute(seriesName, SetFlags.SET_NO_FLAGS, "SeriesMarkerFontColor", selectedAnnot.TextColorAsInt);
        }

        /// <summary>
        /// Adds the delta to whatever font height the chart reports now, so the height is relative.
        /// For example, height 10 with delta 2 is written as 12.
        /// </summary>
        private void setTextSize()
        {
            int f_Old = m_pState.GetChart().GetAttribute<int>(seriesName, GetFlags.GET_NO_FLAGS, "SeriesMarkerFontHeight");
            m_pState.GetChart().SetAttribute(seriesName, SetFlags.SET_NO_FLAGS, "SeriesMarkerFontHeight", f_Old + selectedAnnot.TextDeltaSize);
        }

        private void setText()
        {
            m_pState.GetChart().SetAttribute(seriesName, SetFlags.SET_NO_FLAGS, "SeriesMarkerText", selectedAnnot.Text);
        }

        private void setColor()
        {
            m_pState.GetChart().SetAttribute(seriesName, SetFlags.SET_NO_FLAGS, "SeriesColor", selectedAnnot.ColorAsInt);
        }

        /// <summary>
        /// Like the text size, the marker size is relative to the current value. Here a delta of
        /// zero skips the write completely.
        /// </summary>
        private void setSize()
        {
            int f_Old = m_pState.GetChart().GetAttribute<int>(seriesName, GetFlags.GET_NO_FLAGS, "SeriesMarkerSize");

            if (selectedAnnot.MarkerDeltaSize != 0)
            {
                m_pState.GetChart().SetAttribute(seriesName, SetFlags.SET_NO_FLAGS, "SeriesMarkerSize", f_Old + selectedAnnot.MarkerDeltaSize);
            }
        }

        private void setMarkerType()
        {
            m_pState.GetChart().SetAttribute(seriesName, SetFlags.SET_NO_FLAGS, "SeriesMarkerStyle", selectedAnnot.MarkerType);
        }

        /// <summary>
        /// Deletes this annotation's chart objects. The base name is prefix:code:label, with the
        /// label neither uppercased nor escaped. For parent "S1", code "EARN", label "Earnings", an
        /// empty filter and no args, the XML is requested from "S1:EARN:EARNINGS_0::". When the
        /// chart returns nothing or invalid XML, the method returns before deleting anything.
        /// </summary>
        public void RemoveMeFromChart()
        {
            string name;

            if (m_bPlotAnnot)
            {
                // SeriesName is known once we get the XML back and we update the Series ID with InternalSeriesName
                name = m_sParentPlot + ":" + m_sAnnotName + ":" + ConvertEnumToLabelString(m_iAnnotId);
            }
            else
            {
                // SeriesName is known once we get the XML back and we update the Series ID with InternalSeriesName
                name = m_sParentName + ":" + m_sAnnotName + ":" + ConvertEnumToLabelString(m_iAnnotId);
            }

            string unique_id_mangled = name.ToUpper(CultureInfo.InvariantCulture) + "_0:" + SecurityElement.Escape(selectedAnnot.Filter) + ":" + SecurityElement.Escape(string.Join(",", selectedAnnot.Arguments.ToArray()));
            string author_action = m_pState.GetChart().ObjectAction<string>(unique_id_mangled, ActionFlags.ACTION_NO_FLAGS, "GetObjectXML", "");

            if (string.IsNullOrEmpty(author_action))
            {
                return;
            }

            XmlDocument xml = new XmlDocument();
            try
            {
                xml.LoadXml(author_action);
            }
            catch (Exception)
            {
                return;
            }

            XmlNodeList xml_action = xml.SelectNodes("/FDSData/Data/DI");

            // Deletes one object per data item, named "..._Action0", "..._Action1" and so on, in
            // the same pattern as the queried object.
            for (int idx = 0; idx < xml_action.Count; ++idx)
            {
                string unique_id_mangled_action = name.ToUpper(CultureInfo.InvariantCulture) + "_Action" + idx.ToString() + ":" + SecurityElement.Escape(selectedAnnot.Filter) + ":" + SecurityElement.Escape(string.Join(",", selectedAnnot.Arguments.ToArray()));
                m_pState.GetChart().DeleteObject(unique_id_mangled_action, DeleteFlags.DELETE_NO_FLAGS);
            }

            foreach (var added_series in m_added_series)
            {
                string yAxisName = createUniqueName(added_series);
                m_pState.GetChart().DeleteObject(yAxisName, DeleteFlags.DELETE_WITH_CHILD_FLAG);
            }

            // Flattens every series' annotation list. The shared "FC_" object for this code name
            // is deleted only when exactly one annotation with this ID remains.
            if (m_pState.GetIcsChart().GetAnnotationList().SelectMany(a => a.Value).Where(a => a.AnnotID == this.AnnotID).Count() == 1)
            {
                m_pState.GetChart().DeleteObject("FC_" + this.m_sAnnotName, DeleteFlags.DELETE_WITH_CHILD_FLAG);
            }

            m_pState.GetChart().DeleteObject(name, DeleteFlags.DELETE_WITH_CHILD_FLAG);
            m_pState.GetChart().DeleteObject(this.seriesName, DeleteFlags.DELETE_WITH_CHILD_FLAG);

            // Clearing stops a later removal from deleting the same series again.
            m_added_series.Clear();
        }

        /// <summary>
        /// Returns an empty label for unknown IDs, which leaves an empty segment in every name
        /// built from it.
        /// </summary>
        private string ConvertEnumToLabelString(int val)
        {
            IStaticResourceManager staticResourceManager = m_pState.ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();

            if (staticResourceManager.AnnotationList.toFriendly.ContainsKey(val))
            {
                return staticResourceManager.AnnotationList.toFriendly[val];
            }

            return string.Empty;
        }

        /// <summary>
        /// Static, so callers can resolve a code name from an ID without an instance. Unknown IDs
        /// give an empty string.
        /// </summary>
        public static string ConvertEnumToCodeString(int val, IStaticResourceManager staticResourceManager)
        {
            Contract.Requires(staticResourceManager != null);

            return staticResourceManager.AnnotationList.toName.ContainsKey(val)
                ? staticResourceManager.AnnotationList.toName[val]
                : String.Empty;
        }

        /// <summary>
        /// Update XML of the annotation.
        /// </summary>
        private void ProcessSeriesAnnotUpdate(DataRequestGroup fqlRequest)
        {
            string annotString = fqlRequest.GetResult(new FqlRequest(GetTicker(), m_sFetchedFQLCode)).FirstOrDefault().ToString();
            // Parse XML
            if (!string.IsNullOrEmpty(annotString))
            {
                // Turn off AxisResetOnDataChange to prevent scale change while we make changes
                m_pState.GetChart().SetAttribute(m_sParentPlot, SetFlags.SET_NO_FLAGS, "AxisResetOnDataChange", "false");

                XmlDocument xml = new XmlDocument();
                try
                {
                    xml.LoadXml(annotString);
                }
                catch (Exception)
                {
                    return;
                }

                // Each top-level series gets its ID replaced by its unique name, and its original
                // ID is recorded for removal. Each also gets an FDSParent child holding the parent
                // series name. Series without an ID still get FDSParent but are not recorded.
                foreach (XmlNode uniqueIDNodes in xml.SelectNodes("/FDSChart/FDSSeries"))
                {
                    if (uniqueIDNodes != null)
                    {
                        if (uniqueIDNodes.NodeType == XmlNodeType.Element)
                        {
                            XmlElement uniqueIDNodes_element = uniqueIDNodes as XmlElement;

                            string id = uniqueIDNodes_element.GetAttribute("ID");
                            if (id.Length > 0)
                            {
                                // Update ID so it has parent's name
                                string yAxisName = createUniqueName(id);

                                m_added_series.Add(id);

                                uniqueIDNodes_element.SetAttribute("ID", yAxisName);
                            }

                            // Add in additional Parent info
                            XmlElement parent = xml.CreateElement("FDSParent");
                            parent.InnerText = m_sParentName;
                            uniqueIDNodes_element.AppendChild(parent);
                        }
                    }
                }

                // Update children, too
                foreach (XmlNode uniqueIDNodes in xml.SelectNodes("/FDSChart/FDSSeries/FDSChildren/FDSData"))
                {
                    if (uniqueIDNodes.NodeType == XmlNodeType.Element)
                    {
                        XmlElement uniqueIDNodes_element = uniqueIDNodes as XmlElement;

                        string id = uniqueIDNodes_element.GetAttribute("ID");

                        string yAxisName = string.Empty;
                        if (id.Length > 0)
                        {
                            // Update ID so it has parent's name
                            yAxisName = createUniqueName(id);

                            uniqueIDNodes_element.SetAttribute("ID", yAxisName);
                        }

                        // Add in additional Parent info
                        XmlElement parent = xml.CreateElement("FDSParent");
                        parent.InnerText = yAxisName;
                        uniqueIDNodes.AppendChild(parent);
                    }
                }

                // Our callback Filter calls the same annotation several times so they have diff annot_id
                // Need to include the filter in the unique series string as well

                foreach (XmlNode xmlValues in xml.SelectNodes("/FDSChart/FDSSeries/FDSAppAttributes/Attr | /FDSChart/FDSSeriesStyle/FDSAppAttributes/Attr"))
                {
                    if (xmlValues.NodeType == XmlNodeType.Element)
                    {
                        // Add in parent/filter info to mouse interaction
                        XmlElement child = xmlValues as XmlElement;

                        string id, series;

                        Globals.SplitAttribute(child.InnerText, out id, out series);
                        // Only click handlers are rewritten, as the trimmed handler name, " = ",
                        // and the unique name of the trimmed target.
                        if (id.TrimEnd() == "OnLeftButtonClick")
                        {
                            child.InnerText = id + " = " + createUniqueName(series.TrimStart());
                        }
                    }
                }

                foreach (XmlNode xmlValue in xml.SelectNodes("/FDSChart/FDSSeries/FDSChildren/FDSData/Data/DI"))
                {
                    // Rewrites object="ID" references in data item text to the renamed series. The
                    // list includes IDs recorded by earlier updates as well.
                    foreach (string series in m_added_series)
                    {
                        xmlValue.InnerText = xmlValue.InnerText.Replace(string.Format(string.Format("object=\"{0}\"", series)), string.Format("object=\"{0}\"", createUniqueName(series)));
                    }
                }

                // The edited document is serialized and passed with an empty object name through
                // SetXMLSnippit. The axis reset is then turned back on and the crosshair tooltip
                // refreshed.
                StringWriter sw = new StringWriter();
                XmlTextWriter tx = new XmlTextWriter(sw);
                xml.WriteTo(tx);
                annotString = sw.ToString();
                m_pState.GetChart().ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "SetXMLSnippit", annotString);

                // Turn back on AxisResetOnDataChange
                m_pState.GetChart().SetAttribute(m_sParentPlot, SetFlags.SET_NO_FLAGS, "AxisResetOnDataChange", "true");

                m_pState.GetStyleset().UpdateCrosshairsTooltip();
            }
        }

        private void ProcessPlotAnnotUpdate(DataRequestGroup fqlRequest)
        {
            string annotString = fqlRequest.GetResult(new FqlRequest("", m_sFetchedFQLCode)).FirstOrDefault().ToString();
            // Parse XML
            if (!string.IsNullOrEmpty(annotString))
            {
                XmlDocument xml = new XmlDocument();
                try
                {
                    xml.LoadXml(annotString);
                }
                catch (Exception)
                {
                    return;
                }

                // Only the first top-level series is used. When it is missing or is not an
                // element, nothing is sent to the chart.
                XmlElement parentElement = null;

                var uniqueIDNode = xml.SelectSingleNode("/FDSChart/FDSSeries");
                if (uniqueIDNode != null)
                {
                    if (uniqueIDNode.NodeType == XmlNodeType.Element)
                    {
                        parentElement = uniqueIDNode as XmlElement;
                    }
                }

                if (parentElement == null)
                {
                    return;
                }

                string id = parentElement.GetAttribute("ID");

                // This local shadows the seriesName property. When the ID is empty it stays empty,
                // and the attribute calls at the end address an empty name.
                string seriesName = string.Empty;
                if (!string.IsNullOrEmpty(id))
                {
                    seriesName = createUniqueName(id);

                    parentElement.SetAttribute("ID", seriesName);
                }

                // Add in additional Parent info
                XmlElement parent = xml.CreateElement("FDSParent");
                // Here the series and all its children take the parent plot as FDSParent.
                parent.InnerText = m_sParentPlot;
                parentElement.AppendChild(parent);

                // Update children, too
                foreach (XmlElement uniqueIDNodes in xml.SelectNodes("/FDSChart/FDSSeries/FDSChildren/FDSData"))
                {
                    string name = uniqueIDNodes.GetAttribute("ID");

                    if (!string.IsNullOrEmpty(name))
                    {
                        string childrenSeriesName = createUniqueName(name);
                        uniqueIDNodes.SetAttribute("ID", childrenSeriesName);
                        // In the plot branch, child IDs are recorded for removal and the top-level
                        // series ID is not.
                        m_added_series.Add(name);
                    }

                    // Add in additional Parent info

                    XmlElement childrenParent = xml.CreateElement("FDSParent");
                    childrenParent.InnerText = m_sParentPlot;
                    uniqueIDNodes.AppendChild(childrenParent);
                }

                StringWriter sw = new StringWriter();
                XmlTextWriter tx = new XmlTextWriter(sw);
                xml.WriteTo(tx);
                annotString = sw.ToString();


                IEnumerable<string> plotAnnotationStyle = GetPlotAnnotationStyle();

                m_pState.GetChart().ObjectAction(
                    "",
                    ActionFlags.ACTION_NO_FLAGS,
                    "SetXMLSnippit",
                    annotString);

                // Both attribute calls run after SetXMLSnippit and target the renamed top-level
                // series.
                m_pState.GetChart().SetAttribute(
                        seriesName,
                        SetFlags.SET_NO_FLAGS | SetFlags.SET_NO_FLAGS,
                        "SeriesBGStyle",
                        string.Empty); // Old styleset has it set to white, which causes the annots to be white

                m_pState.GetChart().SetAttributes(
                    seriesName,
                    SetFlags.SET_NO_FLAGS | SetFlags.SET_NO_FLAGS,
                    plotAnnotationStyle);
            }
        }

        /// <summary>
        /// Querys the FDSChart style attributes for annotations
        /// </summary>
        /// <returns> Returns a list of attributes that can be applied to an FDSChart series </returns>
        private IList<string> GetPlotAnnotationStyle()
        {
            // Collects each Attr text under the ANNOT0 style section, resolved with the state's
            // namespace manager. OnYAxis=Y4 is always appended last, so the list is never empty.
            XmlNode annot0 = m_pState.GetStyleSection("ANNOT0");

            IList<string> appendstring = new List<string>();
            if (annot0 != null)
            {
                foreach (XmlElement xmlValues in annot0.SelectNodes("fdsch:FDSAttributes/fdsch:Attr", m_pState.GetNamespaceManager()))
                {
                    appendstring.Add(xmlValues.InnerText);
                }
            }

            appendstring.Add("OnYAxis=Y4");
            // Append other info, meant for a new plot annotation so we move it to the Y4 Axis

            return appendstring;
        }


        /// <summary>
        /// Gets the ticker for the parent series.
        /// </summary>
        /// <returns>A string value.</returns>
        private string GetTicker()
        {
            // Returns an empty ticker when there is no parent name, no chart, or no series with
            // that name.
            if (string.IsNullOrEmpty(m_sParentName) || m_pState.GetIcsChart() == null)
            {
                return string.Empty;
            }

            ICS_Series series = m_pState.GetIcsChart().GetSeries(m_sParentName);
            if (series != default(ICS_Series))
            {
                return series.GetTicker();
            }

            return string.Empty;
        }

        /// <summary>
        /// Compare two annoataions for equality.
        /// </summary>
        /// <param name="sa">Selected annotation.</param>
        /// <returns>True if annotataions are the same.</returns>
        public bool isEqual(SelectedAnnotation sa)
        {
            // Compares with the deep copy taken at construction, using SelectedAnnotation.Equals.
            return this.selectedAnnot.Equals(sa);
        }
    }
}
