/*
 * Keeps two XML documents in step with one chart control: the chart XML read from the control
 * through GetXMLString, and a template document stored as escaped text inside the chart's FDSData
 * node whose ID contains "XMLTemplate". InitXmlRoots reloads both documents from the control and
 * rebuilds the cached roots and namespace managers. Edit methods change the cached DOMs, then
 * WriteToTemplate serializes the template back into that node and pushes the whole chart to the
 * control with SetXMLString. Methods that call AddObject, SetChild or DeleteObject on the control
 * reload through InitXmlRoots afterwards. DeleteSeries keeps per-data-ID snapshots that UndoDelete
 * can restore, and most failures are logged and turned into an empty string, false or a plain
 * return.
 */
using System.Collections.Generic;
using System.Xml;
using BelreVo.Interop.WelleDor;
using FDSChart = BelreVo.Interop.FDSChart.FDSChart;
using System.IO;
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Security;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Edits for one chart control; the cached documents are only correct after InitXmlRoots, so
    /// every method that changes the control's objects reloads before returning.
    /// </summary>
    public class ChartXmlEditor
    {
        /// <summary>
        /// Control that every read and write goes through; all chart XML comes from and goes back
        /// to it as a string.
        /// </summary>
        private FDSChart _fdsChart;
        /// <summary>
        /// Parsed from the unescaped text of the chart's XMLTemplate DI element; replaced by each
        /// InitXmlRoots call.
        /// </summary>
        private XmlDocument _template;
        private XmlDocument _chart;
        /// <summary>
        /// Root fields point into the current documents; after a document is reloaded they must be
        /// reset, which InitXmlRoots does.
        /// </summary>
        private XmlElement _templateRoot;
        private XmlElement _chartRoot;
        /// <summary>
        /// Both managers bind the "fdsch" prefix to NamespaceString on their own document's
        /// NameTable, so they are rebuilt whenever a document is recreated.
        /// </summary>
        private XmlNamespaceManager _templateNamespaces;
        private XmlNamespaceManager _chartNamespaces;
        /// <summary>
        /// Snapshots of the whole template and chart as OuterXml strings, taken by DeleteSeries and
        /// keyed by the data ID it was given; a later delete with the same ID overwrites the entry,
        /// and UndoDelete removes it after use.
        /// </summary>
        Dictionary<string, string> templateMap = new Dictionary<string, string>();
        Dictionary<string, string> chartMap = new Dictionary<string, string>();

        /// <summary>
        /// InitXmlRoots runs at once without a try/catch, so a chart without an XMLTemplate DI node
        /// makes the constructor throw.
        /// </summary>
        public ChartXmlEditor(FDSChart fdsChart)
        {
            _fdsChart = fdsChart;

            InitXmlRoots();
        }

        /// <summary>
        /// Works on a deep clone so the cached _chart keeps its template; if no XMLTemplate node
        /// exists, RemoveChild gets null, throws, and the method logs it and returns "".
        /// </summary>
        public string GetChartXmlWithoutTemplate()
        {
            try
            {
                XmlDocument chartCopy = (XmlDocument)_chart.CloneNode(true);
                XmlNode chart = chartCopy.SelectSingleNode("/fdsch:FDSChart", _chartNamespaces);
                XmlNode templateData = chart.SelectSingleNode("fdsch:FDSData[contains(@ID,'XMLTemplate')]", _chartNamespaces);
                // This removes the template node from a copy, so the cached _chart keeps it.
                chart.RemoveChild(templateData);
                return XmlToString(chartCopy);
            }
            catch (Exception e)
            {
                    TPLogger.Error(e);
                    return "";   
            }
        }
        /// <summary>
        /// Serializes the cached document, not a fresh read from the control, so it reflects the
        /// state as of the last load or render.
        /// </summary>
        public string GetChartXml() 
        { 
           return XmlToString(_chart);
        }

        public string GetTemplateXml()
        {
            return XmlToString(_template);
        }

        /// <summary>
        /// Takes the first FDSProperties Property whose text starts with "CHART_NAME " and returns
        /// what follows the first "=", trimmed; e.g. "CHART_NAME = Sales" gives "Sales", and text
        /// without "=" gives IndexOf -1 + 1 = 0, so the whole text trimmed.
        /// </summary>
        public string GetChartTitle()
        {
            try
            {
                XmlNode chartTitle = _chartRoot.SelectSingleNode("/fdsch:FDSChart/fdsch:FDSProperties/fdsch:Property[starts-with(.,\"CHART_NAME \")]", _chartNamespaces);
                if (null == chartTitle)
                {
                    return "";
                }
                string chartTitleText = chartTitle.InnerText;
                return chartTitleText.Substring(chartTitleText.IndexOf("=") + 1).Trim();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return "";
            }
        }

        /// <summary>
        /// Reads the comma list in the template's ADD_DATA Var; an index inside the list picks that
        /// entry, any larger index falls back to the first. With "CUSTOM SERIES(0),CUSTOM
        /// SERIES(1)", index 1 gives the second and index 5 the first; a missing Var gives "".
        /// </summary>
        public string GetSeriesName(int index)
        {
            try
            {
                string seriesName = "";
                
                // Get header from names (can be used for all series, first series, or a specific value)
                XmlNode namesNode = _templateRoot.SelectSingleNode("//fdsch:Var[@ID=\"ADD_DATA\"]", _templateNamespaces);
                if (null != namesNode)
                {
                    var names = namesNode.InnerText.Split(',');
                    if (names.Length != 0)
                    {
                        // A negative index still passes this length test and throws on
                        // names[index]; the catch then logs it and returns "".
                        seriesName = (names.Length >= (index + 1)) ? names[index] : names[0];
                    }
                }
                return seriesName;
            }
            catch (Exception e)
            {   
                TPLogger.Error(e);
                return "";
            }

        }

        /// <summary>
        /// Adds a data partition: an FDSData node with a DataType and an empty Data child goes into
        /// the template, the control gets the object with the values, and then both cached
        /// documents are reloaded from the control. Returns false if any step throws.
        /// </summary>
        public bool AddDataElement(string dataID, string[] dataElements, bool isXAxis)
        {
            try
            {
                // Also creates FDSScript/FDSChart in the template when missing, and writes the
                // template back and refreshes before returning.
                XmlNode templateNode = GetTemplateFDSChartNode();

                // Add a Data node to the chart
                XmlElement newDataElement = _template.CreateElement("FDSData", NamespaceString);
                newDataElement.SetAttribute("ID", dataID);

                AddFlags addTarget;
                XmlElement newDataType = _template.CreateElement("DataType", NamespaceString);

                // X-axis data is typed DATE and added with ADDDATA_BOTH; any other data is FLOAT
                // and added with ADDDATA_AXIS2.
                if (isXAxis)
                {
                    newDataType.InnerText = "DATE";
                    addTarget = AddFlags.ADDDATA_BOTH;
                }
                else
                {
                    newDataType.InnerText = "FLOAT";
                    addTarget = AddFlags.ADDDATA_AXIS2;
                }
                newDataElement.AppendChild(newDataType);

                XmlElement newData = _template.CreateElement("Data", NamespaceString);
                newDataElement.AppendChild(newData);
                templateNode.AppendChild(newDataElement);

                WriteToTemplate(doNotRefresh: false);
                
                // The first element is treated as the header and dropped, as in the
                // Edit*DataElement loops that start at index 1: {"Price","10","11"} passes
                // {"10","11"}, while an array with one element or none passes a one-element array
                // holding null.
                IEnumerable<string> elementsToAdd = dataElements.Length > 1 ? dataElements.Skip(1) : new string[1];
                _fdsChart.AddObject(dataID, ObjectType.DATA, addTarget, "Data", elementsToAdd);
                _fdsChart.Refresh();
                // Reads the control's XML after the add so that RefreshChartRender reloads _chart
                // with the object the control created.
                string newChart = _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "GetXMLString", "") as string;
                RefreshChartRender(newChart);

                // RefreshChartRender replaced _chart's nodes, so the roots and template are parsed
                // again here.
                InitXmlRoots();

                return true;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return false;
            }
        }

        /// <summary>
        /// Creates a custom series and returns its new ID, or "" if no x-axis can be found, the
        /// template has no Variables node, or a step throws.
        /// </summary>
        public string AddSeriesElement(string seriesName, SeriesDataChildren dataIDs)
        {
            try
            {
                // Total number of custom series
                int seriesCustomCount = 0;
                string seriesID;
                // Takes the lowest free number, so gaps are reused: with CUSTOM SERIES(0) and
                // CUSTOM SERIES(2) in the chart, the new ID is CUSTOM SERIES(1).
                while (true)
                {
                    seriesID = "CUSTOM SERIES(" + seriesCustomCount.ToString() + ")";
                    if (null == _chartRoot.SelectSingleNode("//fdsch:FDSSeries[@ID='" + seriesID + "']", _chartNamespaces))
                    {
                        break;
                    }
                    seriesCustomCount++;
                }

                //If the XAxis Id in dataIDs is empty, the new series will share xaxis with the first series in the chart
                if (string.IsNullOrEmpty(dataIDs.XAxisId))
                {
                    // XPath positions start at 1, so ChildId[2] is the second child, the x-axis
                    // slot, matching the order label, X, Y used for ChildIds below and in
                    // GetIDList.
                    XmlNode firstSeriesLabel = _chartRoot.SelectSingleNode("/fdsch:FDSChart/fdsch:FDSSeries/fdsch:FDSChildren/fdsch:ChildId[2]", _chartNamespaces);
                    if (null == firstSeriesLabel)
                    {
                        return "";
                    }
                    // dataIDs is a struct passed by value, so this fills only the local copy; the
                    // caller's value keeps its empty XAxisId.
                    dataIDs.XAxisId = firstSeriesLabel.InnerText;
                }

                // Add series name into template's ADD_DATA using comma separated values for new series's header
                XmlNode chartVariables = _templateRoot.SelectSingleNode("/fdsch:FDSChartTemplate/fdsch:FDSVariables/fdsch:Variables", _templateNamespaces);
                if (null == chartVariables)
                {
                    return "";
                }
                XmlNode namesNode = null;
                namesNode = chartVariables.SelectSingleNode("fdsch:Var[@ID='ADD_DATA']", _templateNamespaces);
                if (namesNode == null)
                {
                    namesNode = _template.CreateElement("Var", NamespaceString);
                    var namesId = _template.CreateAttribute("ID");
                    namesId.Value = "ADD_DATA";
                    namesNode.Attributes.Append(namesId);
                    namesNode.InnerText = seriesID;
                    chartVariables.AppendChild(namesNode);
                }
                else
                {
                    // New IDs go on the end of the list, e.g. "CUSTOM SERIES(0)" becomes "CUSTOM
                    // SERIES(0),CUSTOM SERIES(1)".
                    namesNode.InnerText = namesNode.InnerText + "," + seriesID;
                }

                // Add FDSSeries node in the template fdsdata
                XmlNode templateNode = GetTemplateFDSChartNode(); // FDSChart
                XmlElement newSeriesNode = _template.CreateElement("FDSSeries", NamespaceString);
                newSeriesNode.SetAttribute("ID", seriesID);
                XmlElement appAttributes = _template.CreateElement("FDSAppAttributes", NamespaceString);
                XmlElement appAttribute = _template.CreateElement("Attr", NamespaceString);
                appAttribute.InnerText = "Label = Enter Header(0)";
                appAttributes.AppendChild(appAttribute);
                newSeriesNode.AppendChild(appAttributes);
                XmlComment comment = _template.CreateComment("AG2StyleTag:style=DEFAULT_SERIES_STYLE");
                newSeriesNode.AppendChild(comment);
                XmlElement children = _template.CreateElement("FDSChildren", NamespaceString);
                XmlElement childID = _template.CreateElement("ChildId", NamespaceString);
                // The first ChildId is left empty; hasOtherYData still checks this slot, skipping
                // only the second (x-axis) one.
                children.AppendChild(childID);
                XmlElement dateID = _template.CreateElement("ChildId", NamespaceString);
                dateID.InnerText = dataIDs.XAxisId;
                children.AppendChild(dateID);
                XmlElement dataID = _template.CreateElement("ChildId", NamespaceString);
                dataID.InnerText = dataIDs.YAxisId;
                children.AppendChild(dataID);
                newSeriesNode.AppendChild(children);
                templateNode.AppendChild(newSeriesNode);

                WriteToTemplate(doNotRefresh: false);

                // The control receives the LabelId from dataIDs, while the template node above
                // keeps an empty first ChildId.
                _fdsChart.AddObject(seriesID, ObjectType.SERIES, AddFlags.NONE, seriesName, dataIDs.GetIDList());
                _fdsChart.Refresh();
               
                // Read from the cached _chartRoot, which has not been reloaded since AddObject; if
                // no FDSPlot exists this throws after the template and control already hold the
                // new series, and "" is returned.
                string chartId = _chartRoot.SelectSingleNode("/fdsch:FDSChart/fdsch:FDSPlot/@ID", _chartNamespaces).InnerText;
                _fdsChart.SetChild(chartId, seriesID, ChildFlags.NONE);

                _fdsChart.Refresh();

                // Reloads between refreshes so the cached chart includes the series just attached
                // to the plot.
                InitXmlRoots();

                _fdsChart.Refresh();

                return seriesID;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return "";
            }
        }

        /// <summary>
        /// Puts the series that holds dataId on a second axis: the "Y2 Axis" layer is created in
        /// the control and attached to the plot, then mirrored as an FDSLayer in the template, and
        /// three attributes are written. Errors are only logged.
        /// </summary>
        public void AddLayer(string dataId)
        {
            try{
            // Looked up before the reload, from the chart as it was on entry.
            string seriesToLayer = GetSeriesIDFromDataID(dataId);
            _fdsChart.AddObject("Y2 Axis", ObjectType.LAYER, AddFlags.NONE, "Y2 Axis", null);
            string chartId = _chartRoot.SelectSingleNode("/fdsch:FDSChart/fdsch:FDSPlot/@ID", _chartNamespaces).InnerText;
            _fdsChart.SetChild(chartId, "Y2 Axis", ChildFlags.NONE);
            _fdsChart.Refresh();

            InitXmlRoots();   
            // Takes the first FDSChart anywhere in the template and does not create one; if none
            // exists the null node throws and the catch logs it.
            XmlNode templateNode = _templateRoot.SelectSingleNode("//fdsch:FDSChart", _templateNamespaces) as XmlNode;
            XmlElement newSeriesNode = _template.CreateElement("FDSLayer", NamespaceString);
            newSeriesNode.SetAttribute("ID", "Y2 Axis");
            templateNode.AppendChild(newSeriesNode);

            WriteToTemplate(doNotRefresh: false);

            // OnLayer = Y2 Axis is the text GetYColumnType looks for; each EditElementAttribute
            // call writes the template and refreshes the control.
            EditElementAttribute("FDSSeries", seriesToLayer, "OnLayer", "Y2 Axis");
            EditElementAttribute("FDSLayer", "Y2 Axis", "SharedAxisMask", "2");
            EditElementAttribute("FDSLayer", "Y2 Axis", "Label", "Y2 Axis");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Replaces the values of one top-level FDSData in the cached chart and pushes the chart
        /// straight to the control; the template text and the cached roots are not touched.
        /// </summary>
        public void EditChartDataElement(string dataID, string[] dataElements)
        {
            try
            {
                if (_fdsChart == null) return;
                XmlNode dataNode = _chartRoot.SelectSingleNode("/fdsch:FDSChart/fdsch:FDSData[@ID='" + dataID + "']/fdsch:Data", _chartNamespaces);
                if (null == dataNode)
                {
                    return;
                }

                dataNode.RemoveAll();

                // Index 0 is the header and is skipped: {"Price","10","11"} leaves two DI
                // elements, "10" and "11"; an array of one element or none leaves Data empty.
                for (int i = 1; i < dataElements.Length; i++)
                {
                    var element = dataElements[i];
                    XmlElement newElement = _chart.CreateElement("DI", NamespaceString);
                    newElement.InnerText = element;
                    dataNode.AppendChild(newElement);
                }
                var chartString = XmlToString(_chart);
                _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "SetXMLString", chartString);
                _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "Refresh", "");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Same replacement as EditChartDataElement but in the template, matching the FDSData at
        /// any depth; WriteToTemplate then embeds the template into the chart and refreshes.
        /// </summary>
        public void EditTemplateDataElement(string dataID, string[] dataElements)
        {
            try
            {
                XmlNode dataNode = _templateRoot.SelectSingleNode("//fdsch:FDSData[@ID='" + dataID + "']/fdsch:Data", _templateNamespaces);
                if (null == dataNode)
                {
                    return;
                }

                dataNode.RemoveAll();

                for (int i = 1; i < dataElements.Length; i++)
                {
                    var element = dataElements[i];
                    XmlElement newElement = _template.CreateElement("DI", NamespaceString);
                    newElement.InnerText = element;
                    dataNode.AppendChild(newElement);
                }

                WriteToTemplate(doNotRefresh: false);
            }

            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// A data ID that no series refers to gives an empty series ID, so the attribute lookup
        /// matches only an element whose ID is empty, yet the template is still written back.
        /// </summary>
        public void EditSeriesHeader(string dataId, string newHeader)
        {
            string seriesID = GetSeriesIDFromDataID(dataId);
            EditElementAttribute("FDSSeries", seriesID, "Label", newHeader);
        }

        /// <summary>
        /// Removes one data partition from the chart or template DOM chosen by xmlType ("chart" or
        /// "template"; anything else does nothing) and fixes up the series ChildIds that refer to
        /// it. Nothing is pushed to the control here; callers follow with WriteToTemplate.
        /// </summary>
        private void DeleteDataNode(string xmlType, string dataId, string seriesId="")
        {
            try
            {
                XmlElement root;
                XmlNamespaceManager nameSpaces;
                if (xmlType == ("chart"))
                {
                    root = _chartRoot;
                    nameSpaces = _chartNamespaces;
                }
                else if (xmlType == "template")
                {
                    root = _templateRoot;
                    nameSpaces = _templateNamespaces;
                }
                else
                {
                    return;
                }

                //Delete the FDSData node that holds data
                XmlNode dataNode = root.SelectSingleNode("//fdsch:FDSData[@ID='" + dataId + "']", nameSpaces);
                if (dataNode != null)
                {
                    dataNode.ParentNode.RemoveChild(dataNode);
                }

                //Update the children for corresponding series
                string dataXPath = "//fdsch:FDSSeries/fdsch:FDSChildren/fdsch:ChildId[contains(text(), '" + dataId + "')]";
                if (!string.IsNullOrEmpty(seriesId))
                {
                    // Turns "//fdsch:FDSSeries/..." into "//fdsch:FDSSeries[@ID=\"id\"]/..." so
                    // only that series' children are changed.
                    dataXPath = dataXPath.Replace("FDSSeries", "FDSSeries[@ID=\"" + seriesId + "\"]");
                }
                XmlNodeList dataNodes = root.SelectNodes(dataXPath, nameSpaces);
                if (dataNodes != null)
                {
                    //If there is another series not in the data being delete chart X values to that
                    string sharedXFdsData = "";
                    // Looks downward from n-1 to 0 for a remaining CUSTOM X partition in the same
                    // document; e.g. deleting CUSTOM X(3) when X(2) is gone and X(1) exists picks
                    // "CUSTOM X(1)". For CUSTOM X(0), or a number TryParse cannot read (giving 0),
                    // the loop never runs and the references are cleared.
                    if (dataId.StartsWith("CUSTOM X("))
                    {
                        int subTotal;
                        int.TryParse(dataId.Replace("CUSTOM X(", "").Replace(")", ""), out subTotal);
                        while (subTotal > 0)
                        {
                            subTotal--;
                            string fdsData = "//fdsch:FDSData[@ID=\"" + ("CUSTOM X(" + subTotal.ToString()) + ")\"]";
                            var data = root.SelectSingleNode(fdsData, nameSpaces);
                            if (data != null)
                            {
                                sharedXFdsData = "CUSTOM X(" + subTotal.ToString()+")";
                                break;
                            }
                        }
                    }
                    // RemoveAll empties the ChildId but keeps the element, so the other children
                    // stay in their positions and the second slot is still read as the x-axis.
                    foreach (XmlNode element in dataNodes)
                    {
                        if (!string.IsNullOrEmpty(sharedXFdsData))
                        {
                            element.InnerText = sharedXFdsData;
                        }
                        else
                        {
                            element.RemoveAll();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Tells whether the template series still refers to data other than dataId, ignoring the
        /// second ChildId (the shared x-axis). Children {"", "CUSTOM X(0)", "PRICE"} give false for
        /// "PRICE" and true for "CUSTOM X(0)"; a series with no children gives false.
        /// </summary>
        private bool hasOtherYData(string dataId, string seriesId)
        {
            bool hasOtherYDataInChart = false;
            XmlNodeList seriesDataChildren = _templateRoot.SelectNodes("//fdsch:FDSSeries[@ID=\"" + seriesId + "\"]/fdsch:FDSChildren/fdsch:ChildId", _templateNamespaces);
            if (seriesDataChildren != null)
            {
                for (int index = 0; index < seriesDataChildren.Count; index++)
                {
                    //We wanna skip the shared x axis data references
                    if (index == 1)
                    {
                        continue;
                    }

                    XmlNode element = seriesDataChildren[index];
                    if (!string.IsNullOrEmpty(element.InnerText) && element.InnerText != dataId)
                    {
                        hasOtherYDataInChart = true;
                        break;
                    }
                }
            }
            return hasOtherYDataInChart;
        }

        //Delete series only when we delete by series header, not X or Y
        public void DeleteSeries(string dataId, bool isCustomSeries)
        {
            // Snapshots come first, so UndoDelete restores the state from before any removal
            // below, even when a later step throws.
            try
            {
                string seriesIdToDelete = GetSeriesIDFromDataID(dataId);
                chartMap[dataId] = (_chart.CloneNode(true)).OuterXml;
                templateMap[dataId] = (_template.CloneNode(true)).OuterXml;
                
                XmlNodeList seriesDataChildren = _chartRoot.SelectNodes("//fdsch:FDSSeries[@ID=\"" + seriesIdToDelete + "\"]/fdsch:FDSChildren/fdsch:ChildId", _chartNamespaces);

                if (isCustomSeries)
                {
                    // If we are deleting only X axis we do delete only the data partition
                    // since it could be used by the first series in the chart
                    if (dataId.StartsWith("CUSTOM X"))
                    {
                        DeleteDataNode("chart", dataId);
                        DeleteDataNode("template", dataId);
                        WriteToTemplate(doNotRefresh: false);
                        return;
                    }
                    
                    //Delete the series node
                    XmlNode seriesNode = _templateRoot.SelectSingleNode("//fdsch:FDSScript/fdsch:FDSChart/fdsch:FDSSeries[@ID='" + seriesIdToDelete + "']", _templateNamespaces);
                    // The whole series is removed from the template only if it exists there and
                    // dataId is its only data; otherwise only the references to dataId in that
                    // series are cleared.
                    if (null != seriesNode && !hasOtherYData(dataId, seriesIdToDelete))
                    {
                        //Update any "ADD_DATA" refs that have this series
                        XmlNode variablesNode = _templateRoot.SelectSingleNode("//fdsch:Var[@ID='ADD_DATA']", _templateNamespaces);
                        string seriesIdReference = variablesNode.InnerText;
                        // "CUSTOM SERIES(0),CUSTOM SERIES(1)" without CUSTOM SERIES(0) becomes
                        // "CUSTOM SERIES(1)"; without CUSTOM SERIES(1) the first Replace misses,
                        // the second leaves "CUSTOM SERIES(0),", and Trim(',') gives "CUSTOM
                        // SERIES(0)". If ADD_DATA is missing this throws and the catch logs it.
                        seriesIdReference = seriesIdReference.Replace(seriesIdToDelete+",", "").Replace(seriesIdToDelete, "").Trim(',');
                        if (seriesIdReference == string.Empty)
                        {
                            // An empty list drops the Var completely; AddSeriesElement creates it
                            // again for the next series.
                            variablesNode.ParentNode.RemoveChild(variablesNode);
                        }
                        else
                        {
                            variablesNode.InnerText = seriesIdReference;
                        }

                        seriesNode.ParentNode.RemoveChild(seriesNode);          
                        
                        //Delete the data series
                        XmlNode dataNode = _templateRoot.SelectSingleNode("//fdsch:FDSScript/fdsch:FDSChart/fdsch:FDSData[@ID='" + dataId + "']", _templateNamespaces);
                        if (null != dataNode)
                        {
                            dataNode.ParentNode.RemoveChild(dataNode);
                        }

                        //Delete the custom layer if something is sitting in Y2
                        if (this.GetYColumnType(dataId) == "Y2")
                        {
                            XmlNode y2Layer = _templateRoot.SelectSingleNode("//fdsch:FDSLayer[contains(@ID, 'Y2')]", _templateNamespaces);
                            if (y2Layer != null)
                            {
                                y2Layer.ParentNode.RemoveChild(y2Layer);
                            }
                        }

                        if (_templateRoot.SelectNodes("//fdsch:FDSScript/fdsch:FDSChart/fdsch:FDSSeries", _templateNamespaces) == null)
                        {
                            _templateRoot.SelectSingleNode("//fdsch:FDSScript", _templateNamespaces).RemoveAll();
                        } 
                    }
                    else
                    {
                        DeleteDataNode("chart", dataId, seriesIdToDelete);
                        DeleteDataNode("template", dataId, seriesIdToDelete);
                        WriteToTemplate(doNotRefresh: false);
                    }
                }

                // Pushes the edited template without a refresh; the refresh comes from
                // RefreshChartRender or the WriteToTemplate call in the branch below.
                WriteToTemplate(doNotRefresh: true);

                // Delete the series chart object.  If the data has been deleted already, 
                // then deleting the output chart series to match makes the chart blank.
                if (!hasOtherYData(dataId, seriesIdToDelete))
                {
                    _fdsChart.DeleteObject(seriesIdToDelete, DeleteFlags.DELETE_CAPOBJ);

                    string updatedXml = _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "GetXMLString", "") as string;

                    // Back up the time axis series id.
                    // Regex for when updating user attribute time axis series id
                    Regex seriesIdRegex = new Regex("<Attr>seriesId = ([0-9]+)<\\/Attr>");
                    Match seriesIdMatch = seriesIdRegex.Match(updatedXml);
                    int seriesId = 0;

                    // Only the last match decides the value: "seriesId = 3" gives 2, "seriesId =
                    // 1" stays 1, and with no match seriesId stays 0 and the Replace below changes
                    // nothing.
                    for (; seriesIdMatch.Success; seriesIdMatch = seriesIdMatch.NextMatch())
                    {
                        int.TryParse(seriesIdMatch.Groups[1].Captures[0].ToString(), out seriesId);
                        if (seriesId > 1) {
                            seriesId--;
                        }
                    }

                    // Every seriesId attribute in the XML receives this same value.
                    updatedXml = seriesIdRegex.Replace(updatedXml, "<Attr>seriesId = " + seriesId + "</Attr>");

                    RefreshChartRender(updatedXml);
                }
                else
                {
                    // The series stays in the control; only this data's references within the
                    // series are cleared in both documents.
                    DeleteDataNode("chart", dataId, seriesIdToDelete);
                    DeleteDataNode("template", dataId, seriesIdToDelete);
                    WriteToTemplate(doNotRefresh: false);
                }      
                
                // Reloads both documents so the cached roots and template match what the control
                // now holds.
                InitXmlRoots();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }   
        }

        /// <summary>
        /// Order matters: the control is cleared, _chart is loaded from xml, then the same text is
        /// set on the control and refreshed. Load replaces _chart's nodes, so _chartRoot no longer
        /// belongs to the document; both callers run InitXmlRoots afterwards. If xml fails to load,
        /// ClearAll has already run and the error is only logged.
        /// </summary>
        private void RefreshChartRender(string xml)
        {
            try
            {
                _fdsChart.ClearAll();
                _chart.Load(new StringReader(xml));
                _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "SetXMLString", xml);
                _fdsChart.Refresh();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Writes "attribute = value" on the element with that type and ID in the chart and again
        /// in the template, then pushes both through WriteToTemplate. The Attr is looked for in
        /// FDSAttributes first, then FDSAppAttributes, by prefix, so any Attr starting with "Label"
        /// is taken for "Label"; when none exists one is created under FDSAppAttributes, creating
        /// that too if needed.
        /// </summary>
        private void EditElementAttribute(string elementType, string elementId, string attribute, string value)
        {
            try
            {
                XmlNode chartElementNode = _chartRoot.SelectSingleNode("//fdsch:" + elementType + "[@ID='" + elementId + "']", _chartNamespaces);
                if (null != chartElementNode)
                {
                    string attributeXPath = "fdsch:FDSAttributes/fdsch:Attr[starts-with(.,'" + attribute + "')]";
                    XmlNode attributeNode = chartElementNode.SelectSingleNode(attributeXPath, _chartNamespaces)
                        ?? chartElementNode.SelectSingleNode("fdsch:FDSAppAttributes/fdsch:Attr[starts-with(.,'" + attribute + "')]", _chartNamespaces);
                    if (attributeNode == null)
                    {
                        XmlNode attributesNode = chartElementNode.SelectSingleNode("fdsch:FDSAppAttributes", _chartNamespaces);

                        if (attributesNode == null)
                        {
                            attributesNode = _chart.CreateElement("FDSAppAttributes", NamespaceString);
                            chartElementNode.AppendChild(attributesNode);
                        }
                        attributeNode = _chart.CreateElement("Attr", NamespaceString);
                        attributesNode.AppendChild(attributeNode);
                    }
                    // Clears any children before the text is set, so the Attr ends up holding only
                    // text such as "Label = Sales".
                    attributeNode.RemoveAll();
                    attributeNode.InnerText = attribute + " = " + value;
                }

                XmlNode templateElementNode = _templateRoot.SelectSingleNode("//fdsch:" + elementType + "[@ID='" + elementId + "']", _templateNamespaces);
                if (null != templateElementNode)
                {
                    string attributeXPath = "fdsch:FDSAttributes/fdsch:Attr[starts-with(.,'" + attribute + "')]";
                    XmlNode attributeNode = templateElementNode.SelectSingleNode(attributeXPath, _templateNamespaces)
                        ?? templateElementNode.SelectSingleNode("fdsch:FDSAppAttributes/fdsch:Attr[starts-with(.,'" + attribute + "')]", _templateNamespaces);
                    if (attributeNode == null)
                    {
                        XmlNode attributesNode = templateElementNode.SelectSingleNode("fdsch:FDSAppAttributes", _templateNamespaces);
                        if (attributesNode == null)
                        {
                            attributesNode = _template.CreateElement("FDSAppAttributes", NamespaceString);
                            templateElementNode.AppendChild(attributesNode);
                        }
                        attributeNode = _template.CreateElement("Attr", NamespaceString);
                        attributesNode.AppendChild(attributeNode);
                    }
                    attributeNode.RemoveAll();
                    attributeNode.InnerText = attribute + " = " + value;
                }

                WriteToTemplate(doNotRefresh: false);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Each snapshot can be restored once: after loading both documents and pushing them to the
        /// control, the entries are removed and the caches reloaded from the control.
        /// </summary>
        public void UndoDelete(string dataId)
        {   
            //cached ADD_DATA with this Id, cannot undo deletion
            if (!chartMap.ContainsKey(dataId) || !templateMap.ContainsKey(dataId))
            {
                return;
            }
            _chart.LoadXml(chartMap[dataId]);
            _template.LoadXml(templateMap[dataId]);
            WriteToTemplate(doNotRefresh: false);
            chartMap.Remove(dataId);
            templateMap.Remove(dataId);
            InitXmlRoots(); 
        }

        /// <summary>
        /// Reads the control's chart XML, parses it, then pulls the template out of the XMLTemplate
        /// DI element and parses that as well. There is no try/catch, so a missing XMLTemplate node
        /// or unparsable text throws to the caller.
        /// </summary>
        private void InitXmlRoots()
        {
            //Load chart Xml
            string chartString = (string) _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "GetXMLString", "");

            _chart = new XmlDocument();
            _chart.Load(new StringReader(chartString));
            
            _chartNamespaces = new XmlNamespaceManager(_chart.NameTable);
            _chartNamespaces.AddNamespace("fdsch", NamespaceString);

            _chartRoot = _chart.DocumentElement;
            // A chart without a root returns before the template is read, so the template fields
            // keep their previous values (null on the first call).
            if (_chartRoot == null)
            {
                return;
            }

            if (_chart.FirstChild.NodeType != XmlNodeType.XmlDeclaration)
            {
                XmlDeclaration declaration = _chart.CreateXmlDeclaration("1.0", null, null);
                declaration.Encoding = "UTF-8";
                _chart.InsertBefore(declaration, _chartRoot);
            }
            
            //Load template
            string templateString = _chartRoot.SelectSingleNode("//fdsch:FDSData[contains(@ID,'XMLTemplate')]/fdsch:Data/fdsch:DI", _chartNamespaces).InnerXml;

            // The template lives escaped as text inside the chart's XMLTemplate DI element, so it
            // is unescaped here; the replaces below then re-escape ampersands and apostrophes and
            // collapse the double escapes this produces, e.g. "&lt;" in the text becomes
            // "&amp;lt;" and then back to "&lt;", so the string parses as XML again.
            templateString = UnescapeXml(templateString);
            //Updating templateString to make sure special characters (&....) are escaped properly
            templateString = templateString.Replace("&", "&amp;");
            templateString = templateString.Replace("'", "&apos;");
            // A bare ampersand in the unescaped text, e.g. "A & B", becomes "A &amp; B" and stays
            // so, since only the five named entities are collapsed back.
            templateString = templateString.Replace("&amp;amp;", "&amp;");
            templateString = templateString.Replace("&amp;gt;", "&gt;");
            templateString = templateString.Replace("&amp;lt;", "&lt;");
            templateString = templateString.Replace("&amp;quot;", "&quot;");
            templateString = templateString.Replace("&amp;apos;", "&apos;");


            _template = new XmlDocument();
            _template.Load(new StringReader(templateString));

            _templateNamespaces = new XmlNamespaceManager(_template.NameTable);
            _templateNamespaces.AddNamespace("fdsch", NamespaceString);

            _templateRoot = _template.DocumentElement;
            // The declaration is inserted only when the template has a root element to put it in
            // front of.
            if (_template.FirstChild.NodeType != XmlNodeType.XmlDeclaration)
            {
                XmlDeclaration declaration = _template.CreateXmlDeclaration("1.0", null, null);
                declaration.Encoding = "UTF-8";
                if (_templateRoot != null)
                {
                    _template.InsertBefore(declaration, _templateRoot);
                }
            }
        }

        /// <summary>
        /// Used both for the "fdsch" XPath prefix and for every element created here; an element
        /// created in another namespace would not match any of the fdsch queries.
        /// </summary>
        private const string NamespaceString = "http://xml.belrevo.com/chart";

        /// <summary>
        /// Returns the ID of the first series in the cached chart with a ChildId containing childId
        /// (a substring match), or "" when none does.
        /// </summary>
        public string GetSeriesIDFromDataID(string childId)
        {
            XmlNode seriesNameNode = _chartRoot.SelectSingleNode("//fdsch:FDSSeries[fdsch:FDSChildren/fdsch:ChildId[contains(.,\"" + childId + "\")]]/@ID", _chartNamespaces);
            if (seriesNameNode != null)
            {
                return seriesNameNode.InnerText;
            }
            return "";
        }

        /// <summary>
        /// "Y2" only when the series has an app attribute containing "OnLayer = Y2 Axis", the text
        /// AddLayer writes; any other case, including no matching series, gives "Y".
        /// </summary>
        public string GetYColumnType(string dataId)
        {
            string seriesName = GetSeriesIDFromDataID(dataId);
            if (null != _chartRoot.SelectSingleNode("//fdsch:FDSSeries[@ID='" + seriesName + "']/fdsch:FDSAppAttributes/fdsch:Attr[contains(text(), 'OnLayer = Y2 Axis')]", _chartNamespaces))
            {
                return "Y2";
            }
            
            return "Y";
        }

        /// <summary>
        /// Reads the text as an XML fragment and returns the first node's text with entities
        /// decoded, e.g. "&amp;lt;FDSChartTemplate&amp;gt;" becomes "&lt;FDSChartTemplate&gt;".
        /// </summary>
        private static string UnescapeXml(string text)
        {
            using (var reader = new StringReader(text))
            {
                var settings = new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment };
                using (XmlReader xmlReader = XmlReader.Create(reader, settings))
                {
                    xmlReader.Read();
                    return xmlReader.ReadString();
                }
            }
        }

        /// <summary>
        /// Writes the whole document, declaration included, through an XmlWriter with default
        /// settings into a string.
        /// </summary>
        private static string XmlToString(XmlDocument document)
        {
            var returnString = "";
            using (var stringWriter = new StringWriter())
            {
                using (var xmlTextWriter = XmlWriter.Create(stringWriter))
                {
                    document.WriteTo(xmlTextWriter);
                    // The writer buffers its output, so it is flushed before the StringBuilder is
                    // read.
                    xmlTextWriter?.Flush();
                    returnString = stringWriter.GetStringBuilder().ToString();
                }
            }
            return returnString;
        }

        /// <summary>
        /// Assigning InnerText stores the serialized template as escaped text in the chart, the
        /// form InitXmlRoots unescapes. The whole chart is then sent to the control, and refreshed
        /// unless doNotRefresh is true. A missing XMLTemplate DI throws, is logged, and nothing is
        /// sent.
        /// </summary>
        private void WriteToTemplate(bool doNotRefresh = false)
        {
            try
            {
                //Update Chart template with appropriate Series and Data
                string xml = XmlToString(_template);
                _chartRoot.SelectSingleNode("//fdsch:FDSData[contains(@ID,'XMLTemplate')]/fdsch:Data/fdsch:DI", _chartNamespaces).InnerText = xml;

                //Update to new chart display
                string chartString = XmlToString(_chart);
                _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "SetXMLString", chartString);
                if (!doNotRefresh)
                {
                    _fdsChart.ObjectAction("", ActionFlags.CLIENTSIDE, "Refresh", "");
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Returns the template's FDSChartTemplate/FDSScript/FDSChart node, creating FDSScript and
        /// FDSChart when absent, after removing any direct child named FDScript. It always writes
        /// the template back and refreshes, even when nothing changed; on an error it returns
        /// whatever node it had, possibly null.
        /// </summary>
        private XmlNode GetTemplateFDSChartNode()
        {
            XmlNode fdsChart=null;
            try
            {
                var fdsChartTemplate = _templateRoot.SelectSingleNode("/fdsch:FDSChartTemplate", _templateNamespaces);

                XmlNode uncachedFDSScripttNode = _templateRoot.SelectSingleNode("/fdsch:FDSChartTemplate/fdsch:FDScript", _templateNamespaces);
                if (uncachedFDSScripttNode != null)
                {
                    fdsChartTemplate.RemoveChild(uncachedFDSScripttNode);
                }
                var chartTemplate = _template.SelectSingleNode("/fdsch:FDSChartTemplate/fdsch:FDSScript", _templateNamespaces);
                if (chartTemplate == null)
                {
                    chartTemplate = _template.CreateElement("FDSScript", NamespaceString);
                    fdsChartTemplate.AppendChild(chartTemplate);
                }
                else
                {
                    fdsChart = chartTemplate.SelectSingleNode("fdsch:FDSChart", _templateNamespaces);
                }

                if (fdsChart == null)
                {
                    fdsChart = _template.CreateElement("FDSChart", NamespaceString);
                    chartTemplate.AppendChild(fdsChart);
                }

                WriteToTemplate(doNotRefresh: false);

                return fdsChart;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return fdsChart;
            }
        }
    }

    /// <summary>
    /// Value type carrying the IDs of one series' children in the order label, X axis, Y axis;
    /// assigning or passing it copies all three.
    /// </summary>
    public struct SeriesDataChildren
    {
        public string LabelId { get; set; }

        public string XAxisId { get; set; }

        public string YAxisId { get; set; }


        /// <summary>
        /// Returns {LabelId, XAxisId, YAxisId}; if YAxisId is blank, the
        /// array returned is {LabelId, XAxisId}.
        /// </summary>
        /// <returns></returns>
        public string[] GetIDList()
        {
            return string.IsNullOrEmpty(YAxisId) ?  new[] { LabelId, XAxisId } : new[] { LabelId, XAxisId, YAxisId };
        }
    }
}
