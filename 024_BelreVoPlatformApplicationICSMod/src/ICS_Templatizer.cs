using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Xml;
using BelreVo.Platform.Application.ICS.Core;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using log4net;
using ChartData = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.ChartData;
using FdsChartUnicode = BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.Model
{
    public abstract partial class ICS_Templatizer<TTemplate, TChart>
        where TTemplate : IcsChartTemplateLib.ChartTemplate
        where TChart : ICS_Chart
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ICS_Templatizer<TTemplate, TChart>));

        protected readonly bool _isPrototypeTemplate;
        protected ICS_State m_pState;
        protected TChart m_Chart;
        protected IList<TemplatizerHelpers.CustomAnnotationMetadata> _customAnnots;
        protected IDictionary<string, IcsVariable> m_VarMap = new Dictionary<string, IcsVariable>();
        protected ChartingFeatureCollection _chartingFeatureCollection;

        private TTemplate m_ChartTemplate;

        /// <summary>
        /// The template, parsed from <see cref="TemplateXml"/> on first use. XML of another chart
        /// type than <typeparamref name="TTemplate"/> fails with a FormatException.
        /// </summary>
        protected TTemplate ChartTemplate
        {
            get
            {
                if (m_ChartTemplate == null)
                {
                    m_ChartTemplate = IcsParser.Instance.ParseTemplate(TemplateXml) as TTemplate;
                    if (m_ChartTemplate == null)
                    {
                        throw new FormatException("The template is not a " + typeof(TTemplate).Name + ".");
                    }
                }
                return m_ChartTemplate;
            }
        }

        /// <summary>
        /// Derived templatizers build the chart from the parsed template here; annotation series
        /// are added separately by AddUserAnnotationToChart.
        /// </summary>
        internal abstract void AddTemplateDataToChart();
        protected abstract XmlDocument GetSaveDoc(bool wantValid);
        protected string TemplateXml { get; private set; }


        /// <summary>
        /// The template XML is only stored here, not parsed; all four reference arguments are
        /// required to be non-null.
        /// </summary>
        protected ICS_Templatizer(ICS_State state, TChart chart, string xml_in
            ,ChartingFeatureCollection chartingFeatureCollection
            ,bool isPrototypeTemplate
            )
        {
            Contract.Requires(chartingFeatureCollection != null);
            Contract.Requires(state != null);
            Contract.Requires(chart != null);
            Contract.Requires(xml_in != null);
            m_pState = state;
            m_Chart = chart;
            this._isPrototypeTemplate = isPrototypeTemplate;
            this.TemplateXml = xml_in;
            this._chartingFeatureCollection = chartingFeatureCollection;
        }

        /// <summary>
        /// Empties only the variable map; the chart, state and template XML stay as they are.
        /// </summary>
        protected void Clear()
        {
            m_VarMap.Clear();
        }

        /// <summary>
        /// Retrieves the version meta data of the active chart
        /// </summary>
        public VersionInfo GetVersionInfo()
        {
            return ChartTemplate.Version;
        }

        /// <summary>
        /// Adds each UserAnnotationSeries in template to chart
        /// </summary>
        internal void AddUserAnnotationToChart()
        {
            // _customAnnots is not set in this constructor, so it must be assigned before this
            // runs or the loop throws.
            foreach (var customAnnot in _customAnnots)
            {
                AddUserAnnotSeries(customAnnot);
            }
        }

        /// <summary>
        /// Using UTF8Encoding(false) keeps the output free of a byte order mark, so the string
        /// decoded below does not start with one.
        /// </summary>
        public static XmlWriterSettings CreateDefaultXmlWritterSettings()
        {
            return new XmlWriterSettings
            {
                Encoding = new System.Text.UTF8Encoding(false), // DO NOT USE Encoding.UTF8. With Encoding.UTF8, it will write a BOM.
                OmitXmlDeclaration = true
            };
        }

        /// <summary>
        /// Represent the chart as an XML string.
        /// </summary>
        /// <param name="wantValidAG">True/False if the XML should be valid</param>
        public string GetTemplateXml(bool wantValidAG)
        {
            // Writing into a byte stream and decoding with the same encoding means the result
            // carries no declaration and no BOM.
            var saveDoc = GetSaveDoc(wantValidAG);

            var settings = CreateDefaultXmlWritterSettings();
            using (var ms = new System.IO.MemoryStream())
            {
                // The writer must be disposed before ToArray so its buffered output has been
                // flushed into the stream.
                using (var xml_writer = XmlWriter.Create(ms, settings))
                {
                    saveDoc.WriteTo(xml_writer);
                }

                return settings.Encoding.GetString(ms.ToArray());
            }
        }

        /// <summary>
        /// Adds a user annotation series (represented as a string object/list of
        /// attributes/children) to the specified fds chart.
        /// </summary>
        /// <param name="annot">The user annotation series object</param>
        protected void AddUserAnnotSeries(TemplatizerHelpers.CustomAnnotationMetadata annot)
        {
            string annotName = annot.Name;
            // The text before the first underscore names the parent series or plot; for
            // "Price_Note_1" the parent is "Price".
            int textIndex = annotName.IndexOf('_');

            // A name with no underscore has no parent, so the user is told and nothing is added to
            // the chart.
            if (textIndex == -1)
            {
                Log.Error("Incorrectly formatted Annotation Name: " + annotName);
                System.Windows.MessageBox.Show("Could not add annotation series.",
                    "Interactive Charting", System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Exclamation);
                return;
            }

            string parentName = annotName.Substring(0, textIndex);
            m_pState.GetChart().AddObject(annotName, FdsChartUnicode.ObjectType.FC_ANNOTATION, 0, "", new List<object>());
            // Attributes and children can only be set after AddObject has created the object under
            // this name.
            m_pState.GetChart().SetAttributes(annotName, FdsChartUnicode.SetFlags.SET_NO_FLAGS, annot.Attrs);
            m_pState.GetChart().SetChildren(annotName, annot.Children, FdsChartUnicode.ChildFlags.CHILD_NO_FLAGS);

            // A series parent records the annotation as an unknown element; otherwise a plot with
            // that name receives it as a child; if neither exists the object stays on the chart
            // without a parent link.
            var series = m_Chart.GetSeries(parentName);
            if (series != null)
            {
                series.AddUnknownFdsChartElement(annotName);
            }
            else
            {
                ICS_Plot plot;
                if (m_Chart.TryGetPlot(parentName, out plot))
                {
                    var plotList = plot.GetChildrenNames(true);
                    SetFdsChartChildrenOnObject(parentName, annotName, plotList);
                }
            }
        }

        /// <summary>
        /// Reuses the first empty name from index 7 onward, so the first seven entries are never
        /// overwritten; if there is no empty one the name is appended. The whole list is then sent
        /// back with APPEND.
        /// </summary>
        private void SetFdsChartChildrenOnObject(string parentName, string name, IList<string> names)
        {
            // Find a null entry and set this drawing there
            bool foundHole = false;
            for (int i = 7; i < names.Count && !foundHole; ++i)
            {
                if (string.IsNullOrEmpty(names[i]))
                {
                    names[i] = name;
                    foundHole = true;
                }
            }

            // If no slot found, then add to end
            if (!foundHole)
            {
                names.Add(name);
            }

            m_pState.GetChart().SetChildren(parentName,
                names,
                FdsChartUnicode.ChildFlags.CHILD_NO_FLAGS);
        }

        /// <summary>
        /// Returns the names of textbox series whose data was found stale; each matching data id is
        /// removed from the chart's ICS data wherever it is used as X or Y.
        /// </summary>
        public List<string> CullBadSeriesTextBoxData()
        {
            List<string> badSeries = new List<string>();
            foreach (var thisData in ChartTemplate.Chart.DataPrioritized)
            {
                if (IsBadSeriesTextBoxData(thisData, ChartTemplate.Chart.Series, ref badSeries))
                {
                    // Remove from ICS data and all data sources that use this data.
                    ((ICS_Chart)m_Chart)._icsDataObjects.RemoveWhere((x => x.Y.Name.Equals(thisData.Id, StringComparison.Ordinal) ||
                                                                        x.X.Name.Equals(thisData.Id, StringComparison.Ordinal)));
                }
            }

            return badSeries;
        }

        /// <summary>
        /// badSeries works as a cache across calls, so the attribute check runs once per series and
        /// later ids with the same prefix match at once.
        /// </summary>
        protected bool IsBadSeriesTextBoxData(ChartData data, IEnumerable<Series> allTheSeries, ref List<string> badSeries)
        {
            // Avoid the formulas.
            if (!string.IsNullOrEmpty(data.Formula))
            {
                return false;
            }

            // Textbox data ids carry a two-character suffix: "_1" for the STRING "Text" entry,
            // "_2" for the DATE entry and "_3" for the FLOAT entry.
            if (((data.Id.EndsWith("_1") && data.DataType.Equals("STRING", StringComparison.OrdinalIgnoreCase) && data.Name.Equals("Text", StringComparison.OrdinalIgnoreCase)) ||
                (data.Id.EndsWith("_2") && data.DataType.Equals("DATE", StringComparison.OrdinalIgnoreCase))) ||
                (data.Id.EndsWith("_3") && data.DataType.Equals("FLOAT", StringComparison.OrdinalIgnoreCase))
                )
            {
                // An id that is only the suffix leaves no series name to look up.
                if (data.Id.Length <= 2)
                {
                    return false;
                }

                // Strips the suffix, e.g. "Box7_2" becomes "Box7".
                string originalName = data.Id.Substring(0, data.Id.Length - 2);
                // If we have found this series is bad before, then we know these are bad.
                if (badSeries.Contains(originalName))
                {
                    return true;
                }

                // SERIES with that original name.
                var series = allTheSeries.FirstOrDefault(x => x.Name == originalName);

                if (series == null)
                {
                    return false;
                }

                // If "IsAnnotation" is true, "AnnotationMode" is 1, and "AnnotationSeriesValue" is true,
                // then it is a textbox series that should be deleted.
                Dictionary<string, string> seriesAttrs = series.Attributes.Select(FdsChartUtilities.GenerateAttributePair).ToDictionary(y => y.Key, y => y.Value);

                // A series that lacks any of these three attributes is not treated as a textbox
                // series; the values are compared with exact case.
                string annotMode, annotSeriesValue, isAnnotation;
                if (seriesAttrs.TryGetValue("AnnotationMode", out annotMode) && annotMode == "1"
                    && seriesAttrs.TryGetValue("AnnotationSeriesValue", out annotSeriesValue) && annotSeriesValue == "true"
                    && seriesAttrs.TryGetValue("IsAnnotation", out isAnnotation) && isAnnotation == "true")
                {
                    badSeries.Add(originalName);
                    return true;
                }
            }

            return false;
        }
    }
}
