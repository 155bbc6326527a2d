/*
 * Wraps one plot element: its name, data mode, relative benchmarks, yield curve spread mode and
 * title colour text, axis info and series groups. ICSChartOptions keys each plot by Name and walks
 * its SeriesGroups to index series and data by name.
 */
using System.Collections.Generic;
using System.Linq;

using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsPlot : IcsObject<IcsPlotElement>
    {
        public string Name
        {
            get
            {
                return this.XmlElement.Name;
            }
            set
            {
                // A rename made after ICSChartOptions has built its tables is not reflected in
                // TryGetPlot.
                this.XmlElement.Name = value;
            }
        }

        public PlotDataModeInfo PlotDataMode
        {
            get
            {
                // Each read wraps the stored element afresh. A null value passed to the setter
                // throws NullReferenceException.
                return new PlotDataModeInfo(this.XmlElement.PlotDataModeInfo);
            }
            set
            {
                this.XmlElement.PlotDataModeInfo = value.XmlElement;
            }
        }

        public RelativeBenchmarks RelativeBenchmarks
        {
            get
            {
                return new RelativeBenchmarks(this.XmlElement.RelativeBenchmarks);
            }
            set
            {
                this.XmlElement.RelativeBenchmarks = value.XmlElement;
            }
        }

        public string YieldCurveSpreadModeJson
        {
            get
            {
                return XmlElement.YieldCurveSpreadModeJson;
            }
            set
            {
                XmlElement.YieldCurveSpreadModeJson = value;
            }
        }

        public string PlotTitleColorsJson
        {
            get
            {
                // The element field is PlotTitleColors, and its text passes through unparsed.
                return XmlElement.PlotTitleColors;
            }
            set
            {
                XmlElement.PlotTitleColors = value;
            }
        }

        public string XAxisInfo
        {
            get
            {
                return XmlElement.XAxisInfo;
            }
            set
            {
                XmlElement.XAxisInfo = value;
            }
        }

        public IEnumerable<SeriesGroup> SeriesGroups
        {
            get
            {
                // A missing groups array reads as an empty sequence, so callers such as
                // ICSChartOptions can enumerate it without a null check.
                if (XmlElement.SeriesGroups != null)
                {
                    // The sequence is lazy, so each enumeration makes new SeriesGroup wrappers.
                    return XmlElement.SeriesGroups.Select(e => new SeriesGroup(e));
                }

                return new List<SeriesGroup>();
            }

            set
            {
                // A null sequence stores null, which the getter then reads back as empty.
                XmlElement.SeriesGroups = IcsObject<IcsSeriesGroupElement>.Unwrap(value);
            }
        }

        internal IcsPlot(IcsPlotElement XmlElement)
            : base(XmlElement)
        {
        }


        public IcsPlot()
            : this(new IcsPlotElement())
        {
        }
    }
}
