/*
 * Describes the XML layout of a chart template so that System.Xml.Serialization can read it into
 * these classes and write it back. The nesting runs from ICSChartOptionsElement through IcsPlots,
 * each IcsPlot, its SeriesGroups and their IcsSeries, down to each IcsData and its X and Y
 * dimensions. Draw-style managers, series property info and stats state are separate shapes that
 * nothing here links to. Most collection getters return an empty array when nothing is set, so
 * callers can loop without null checks. Some object getters keep the default they create, while
 * others return a new one on every read.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
    public class ICSChartOptionsElement
    {
        /// <summary>
        /// Stays null until a value is assigned, because the getter below never stores its
        /// fallback.
        /// </summary>
        private IcsPlotsElement icsPlots;


        [XmlElement("ContextRelativeStartDate")]
        public string ContextRelativeStartDate { get; set; }


        [XmlElement("ContextRelativeEndDate")]
        public string ContextRelativeEndDate { get; set; }


        [XmlElement("Frequency")]
        public string Frequency { get; set; }

        [XmlElement("IdLocked")]
        public string IdLocked { get; set; }

        [XmlElement("IcsPlots")]
        public IcsPlotsElement IcsPlots
        {
            // While unset, each read returns a new empty IcsPlotsElement, so changes made through
            // that result are lost; assign IcsPlots before filling it in code. The getter never
            // returns null, so the serializer always writes an IcsPlots element, empty when unset.
            get => icsPlots ?? new IcsPlotsElement();
            set => icsPlots = value;
        }

        [XmlElement("XAxisInfo")]
        public string XAxisInfo { get; set; }

        [XmlElement("ChartTypeBehaviorKey")]
        public string ChartTypeBehaviorKey { get; set; }

    }

    public class DrawStyleManagersElement
    {
        private DrawStyleManagerElement[] _managers;

        [XmlElement("DrawStyleManager", IsNullable = false)]
        public DrawStyleManagerElement[] Managers
        {
            // A missing list reads as a zero-length array. Each manager is written as a flat,
            // repeated DrawStyleManager element with no wrapper, so an empty array writes nothing.
            get => _managers ?? new DrawStyleManagerElement[0];
            set => _managers = value;
        }
    }

    public class DrawStyleManagerElement
    {
        /// <summary>
        /// Written as an attribute on each DrawStyleManager element, not as a child element.
        /// </summary>
        [XmlAttribute]
        public string SeriesName { get; set; }

        [XmlElement("DrawStyleManagerJSON", IsNullable = false)]
        public string DrawStyleManagerJson { get; set; }

    }

    /// <summary>
    /// XmlRoot applies only when this type is the top object being serialized; when nested, the
    /// parent's XmlElement name is used.
    /// </summary>
    [XmlRoot(Namespace = "", IsNullable = false)]
    public class IcsPlotsElement
    {
        private IcsPlotElement[] values;

        [XmlElement("IcsPlot")]
        public IcsPlotElement[] Values
        {
            get => values ?? new IcsPlotElement[0];
            set => values = value;
        }
    }


    [XmlRoot(Namespace = "", IsNullable = false)]
    public class RelativeBenchmarksElement
    {
        private BenchmarkItemElement[] values;

        [XmlAttribute]
        public int SelectedIndex { get; set; }
        
        [XmlElement("RelativeBenchmark")]
        public BenchmarkItemElement[] Values
        {
            get => values ?? new BenchmarkItemElement[0];
            set => values = value;
        }

    }

    public class IcsPlotElement
    {
        private PlotDataModeInfoElement _plotDataModeInfo;
        private RelativeBenchmarksElement _relativeBenchmarks;
        private string _yieldCurveSpreadModeJson;
        private string _plotTitleColors;
        private string _xAxisInfo;

        /// <summary>
        /// A public field with no fallback, unlike the properties here: if the SeriesGroups element
        /// is absent on read, it stays null, and a null value writes no wrapper element, so callers
        /// must check for null.
        /// </summary>
        [XmlArray("SeriesGroups")]
        [XmlArrayItem("SeriesGroup")]
        public IcsSeriesGroupElement[] SeriesGroups;

        [XmlAttribute()]
        public string Name { get; set; }


        [XmlElement("PlotDataModeInfo")]
        public PlotDataModeInfoElement PlotDataModeInfo
        {
            // Unlike IcsPlots, this getter stores the default it creates, so edits made through a
            // first read are kept and the element is then always written.
            get => _plotDataModeInfo ?? (_plotDataModeInfo = new PlotDataModeInfoElement());
            set => _plotDataModeInfo = value;
        }

        [XmlElement("RelativeBenchmarks")]
        public RelativeBenchmarksElement RelativeBenchmarks
        {
            get => _relativeBenchmarks ?? (_relativeBenchmarks = new RelativeBenchmarksElement());
            set => _relativeBenchmarks = value;
        }

        /// <summary>
        /// With IsNullable false, a null string omits the element instead of writing an xsi:nil
        /// element; the same holds for the next two string properties.
        /// </summary>
        [XmlElement("PlotTitleColors", IsNullable = false)]
        public string PlotTitleColors
        {
            get => _plotTitleColors;
            set => _plotTitleColors = value;
        }

        [XmlElement("YieldCurveSpreadModeJson", IsNullable = false)]
        public string YieldCurveSpreadModeJson
        {
            get => _yieldCurveSpreadModeJson;
            set => _yieldCurveSpreadModeJson = value;
        }

        [XmlElement("XAxisInfo", IsNullable = false)]
        public string XAxisInfo
        {
            get => _xAxisInfo;
            set => _xAxisInfo = value;
        }
    }

    public class IcsSeriesGroupElement 
    {
        /// <summary>
        /// The same shape as SeriesGroups: a wrapper SeriesGroupMembers element holds one IcsSeries
        /// element per entry, and the field stays null when the wrapper is absent.
        /// </summary>
        [XmlArray("SeriesGroupMembers")]
        [XmlArrayItem("IcsSeries")]
        public IcsSeriesElement[] SeriesGroupMembers;

        [XmlAttribute()]
        public string Id { get; set; }
    }

    public class IcsSeriesElement 
    {
        private IcsDatasElement _icsDataObjects;

        [XmlAttribute()]
        public string Name { get; set; }


        /// <summary>
        /// Written as an XML attribute, so its value is limited to text in a single attribute.
        /// </summary>
        [XmlAttribute()]
        public string AuxilarySeriesInfo { get; set; }

        [XmlAttribute()]
        public string StartDate { get; set; }

        [XmlAttribute()]
        public string EndDate { get; set; }


        [XmlElement("SeriesBehaviorJson", IsNullable = false)]
        public string SeriesBehaviorJson { get; set; }

        [XmlElement("XAxisInfo", IsNullable = false)]
        public string XAxisInfo { get; set; }

        [XmlElement("IcsDatas")]
        public IcsDatasElement IcsDataObjects
        {
            // Like IcsPlots, the fallback is not stored, so mutations made while unset are lost,
            // but an empty IcsDatas element is always written.
            get => _icsDataObjects ?? new IcsDatasElement();
            set => _icsDataObjects = value;
        }
    }

    [XmlRoot(Namespace = "", IsNullable = false)]
    public class IcsDatasElement
    {
        private IcsDataElement[] values;

        [XmlElement("IcsData")]
        public IcsDataElement[] Values
        {
            get => values ?? new IcsDataElement[0];
            set => values = value;
        }
    }

    public class IcsDataElement 
    {
        private IcsDataDimensionsElement _dataDimensions;
        private string _xAxisInfo;

        [XmlElement("XAxisInfo", IsNullable = false)]
        public string XAxisInfo
        {
            get => _xAxisInfo;
            set => _xAxisInfo = value;
        }

        [XmlElement("DataDimensions")]
        public IcsDataDimensionsElement DataDimensions
        {
            // Returns a new IcsDataDimensionsElement on each read while unset; both of its
            // dimensions are then null.
            get => _dataDimensions ?? new IcsDataDimensionsElement();
            set => _dataDimensions = value;
        }

        [XmlElement("DataSourceDescriptorId")]
        public string DataSourceDescriptorId { get; set; }
    }


    [XmlRoot(Namespace = "", IsNullable = false)]
    public class IcsDataDimensionsElement
    {
        [XmlElement("XDimension")]
        public IcsDataDimensionElement XDimension { get; set; }

        [XmlElement("YDimension")]
        public IcsDataDimensionElement YDimension { get; set; }
    }

    [XmlRoot(Namespace = "", IsNullable = false)]
    public class IcsDataDimensionElement
    {
        private AlvatecChartAttributesElement _alvatecChartAttributes;

        [XmlAttribute()]
        public string AlvatecChartObjectId { get; set; }


        /// <summary>
        /// Without an XmlElement attribute, the serializer names the element after the property,
        /// AlvatecChartAttributes.
        /// </summary>
        public AlvatecChartAttributesElement AlvatecChartAttributes
        {
            get => _alvatecChartAttributes ?? new AlvatecChartAttributesElement();
            set => _alvatecChartAttributes = value;
        }
    }

    [XmlRoot(Namespace = "", IsNullable = false)]
    public class AlvatecChartAttributesElement
    {
        private  AlvatecChartAttributeElement[] _alvatecChartAttributesElements;

        /// <summary>
        /// With no XmlElement or XmlArray attribute, the array is written inside a wrapper named
        /// AlvatecChartAttributes, holding one AlvatecChartAttributeElement child per item.
        /// Together with the parent property, this gives two nested AlvatecChartAttributes
        /// elements.
        /// </summary>
        public AlvatecChartAttributeElement[] AlvatecChartAttributes
        {
            get => _alvatecChartAttributesElements ?? new AlvatecChartAttributeElement[0];

            set => _alvatecChartAttributesElements = value;

        }
    }

    /// <summary>
    /// All three getters store the default they create, so each child object is made once and its
    /// element is written from then on.
    /// </summary>
    public class SeriesPropertiesInfoElement
    {
        private CorrelationSeriesPropertyInfoElement _correlation;
        /// <summary>
        /// RSquared reuses the correlation shape, so it carries only a CorrelationType value.
        /// </summary>
        private CorrelationSeriesPropertyInfoElement _rsquared;
        private ALVATECStatsSeriesPropertyInfoElement _alvatecStats;


        [XmlElement("Correlation")]
        public CorrelationSeriesPropertyInfoElement Correlation
        {
            get => _correlation ?? (_correlation = new CorrelationSeriesPropertyInfoElement());
            set => _correlation = value;
        }


        [XmlElement("RSquared")]
        public CorrelationSeriesPropertyInfoElement RSquared
        {
            get => _rsquared ?? (_rsquared = new CorrelationSeriesPropertyInfoElement());
            set => _rsquared = value;
        }


        [XmlElement("ALVATECStats")]
        public ALVATECStatsSeriesPropertyInfoElement ALVATECStats
        {
            get => _alvatecStats ?? (_alvatecStats = new ALVATECStatsSeriesPropertyInfoElement());
            set => _alvatecStats = value;
        }
    }

    public class CorrelationSeriesPropertyInfoElement
    {
        [XmlElement("CorrelationType")]
        public string CorrelationType { get; set; }
    }

    public class ALVATECStatsSeriesPropertyInfoElement
    {
        private string[] stats;

        /// <summary>
        /// Each entry becomes its own repeated Stats element with no wrapper, for example two
        /// entries give two Stats siblings.
        /// </summary>
        [XmlElement("Stats")]
        public string[] Stats
        {
            get => stats ?? new string[0];
            set => stats = value;
        }
        
        [XmlElement("ShowCustomStats")]
        public string ShowCustomStats { get; set; }
        
        [XmlElement("StatsDecimalPlaces")]
        public int? StatsDecimalPlaces { get; set; }

        [XmlElement("StatsDateFormat")]
        public string StatsDateFormat { get; set; }
    }

    /// <summary>
    /// Two independent string settings, each read from and written to its own child element.
    /// </summary>
    public class AlvatecStatsStateElement
    {
        [XmlElement("StatsDisplayType")]
        public string StatsDisplayType { get; set; }

        [XmlElement("LabelPosition")]
        public string LabelPosition { get; set; }
    }
}
