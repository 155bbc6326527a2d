/*
 * Builds annotation data queries for a chart and turns their XML answers into filter choices. The
 * constructor takes a logging service from the service provider and creates the fetcher that every
 * query goes through. Fetch builds an annotation formula from the static resource manager's
 * annotation tables and the chart proxy's dates, runs it, and returns the first result as text.
 * GetPossibleFilters takes that XML and pulls, converts and sorts the data items of the series
 * that matches a filter name. It then adds the annotation's predefined filter entries.
 * GetChartColors reads sixteen indexed series colors from the chart.
 */
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Windows.Media;
using System.Xml;
using static BelreVo.Platform.Application.ICS.General.Globals;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class AnnotationsLibrary
    {
        private readonly IChartWrapper _chart;
        private readonly ChartProxy _chartProxy;
        private readonly FqlFetcher _fetcher;
        private readonly IServiceProvider _serviceProvider;

        public AnnotationsLibrary(IChartWrapper chart, ChartProxy chartProxy, IServiceProvider serviceProvider)
        {
            Contract.Requires(chart != null);
            Contract.Requires(chartProxy != null);
            Contract.Requires(serviceProvider != null);

            _chart = chart;
            _chartProxy = chartProxy;
            _serviceProvider = serviceProvider;

            _fetcher = new FqlFetcher(_serviceProvider.GetServiceOrThrow<ILoggingService>());
        }

        public List<Color> GetChartColors()
        {
            // Reads the attributes SeriesColor0 to SeriesColor15 using an empty object name, so
            // index i of the returned list always holds SeriesColor{i}, converted by IntToColor.
            const int count = 16;
            List<Color> colors = new List<Color>();

            for (int i = 0; i < count; ++i)
            {
                string key = "SeriesColor" + i.ToString(CultureInfo.InvariantCulture);
                int c = _chart.GetAttribute<int>("", default(GetFlags), key);
                colors.Add(IntToColor(c));
            }

            return colors;
        }

        /// <summary>
        /// Returns a default selection for the annotation index with an empty argument list. The
        /// overload below also passes resetOFDB through.
        /// </summary>
        public SelectedAnnotation GetDefaults(int annotation)
        {
            return new SelectedAnnotation(annotation, new List<string>(), _serviceProvider.GetServiceOrThrow<IStaticResourceManager>());
        }

        public SelectedAnnotation GetDefaults(int annotation, bool resetOFDB)
        {
            return new SelectedAnnotation(annotation, resetOFDB, new List<string>(), _serviceProvider.GetServiceOrThrow<IStaticResourceManager>());
        }

        public string Fetch(SeriesProxy series, int annotation, List<string> args)
        {
            var staticResourceManager = _serviceProvider.GetServiceOrThrow<IStaticResourceManager>();

            FqlGroup fqlses = new FqlGroup();
            // The literal ends on an open quote so the argument loop and the closing step finish
            // the quoting. With args ["A","B"] the tail becomes varSD,varED,'','','A','B'); and
            // with no args it becomes varSD,varED,'','');
            String fql = "FDSCHART_ANNOTATION_XML2('" + staticResourceManager.AnnotationList.seriesToName[annotation] + "','" + staticResourceManager.AnnotationList.seriesToFriendly[annotation] + "',varSD,varED,'','";
            args.ForEach(a => fql += "','" + a);
            fql += "');";

            // Placeholders are replaced by name across the whole text, arguments included. An
            // argument may therefore use varFRQ even though the base formula only has varSD and
            // varED.
            var dict = new TernarySearchTree<string>(false);
            dict.Insert("varSD", _chartProxy.StartDate.GetFqlCompliantString());
            dict.Insert("varED", _chartProxy.EndDate.GetFqlCompliantString());
            dict.Insert("varFRQ", _chartProxy.Frequency.ResolvedId);

            fql = FqlUtils.ReplaceValues(fql, dict);

            fqlses.AddRequest(new FqlRequest(series.Ticker, fql));
            _fetcher.Execute(fqlses);

            // Builds a new request from the same ticker and the already-substituted formula to
            // read back the result of the request added above.
            return fqlses.GetResult(new FqlRequest(series.Ticker, fql)).FirstOrDefault().ToString();
        }


        /// <summary>
        /// Returns pairs keyed "Values" for data values found in the fetched XML and "FQL" for
        /// predefined filters of the requested type. Duplicates are removed.
        /// </summary>
        public IEnumerable<KeyValuePair<string, object>> GetPossibleFilters(SeriesProxy series, int annotation, FilterInfo fi, List<string> args)
        {
            var filterValues = new List<KeyValuePair<string, object>>();

            var xmlWithPotentialFilters = Fetch(series, annotation, args);

            if (!string.IsNullOrEmpty(xmlWithPotentialFilters))
            {
                var xml = new XmlDocument();
                try
                {
                    xml.LoadXml(xmlWithPotentialFilters);
                }
                catch (Exception)
                {
                    // Unparseable XML returns at once, with no "FQL" entries. An empty fetch
                    // result skips parsing but still gets the "FQL" entries below.
                    return filterValues;
                }

                // Maps the filter name to a series ID. For example, "FQL_PRICE_PREV" loses its
                // five-character "_PREV" suffix, then "FQL_" is removed and the result is
                // lowercased to "price".
                var fi_found = fi.Name;

                if (fi_found.EndsWith("_PREV") || fi_found.EndsWith("_NEXT"))
                {
                    fi_found = fi_found.Remove(fi_found.Length - 5);
                }

                if (fi_found.StartsWith("FQL_"))
                {
                    fi_found = fi_found.Replace("FQL_", "");
                }

                fi_found = fi_found.ToLower();

                var nodes = xml.SelectNodes(string.Format("/FDSChart/FDSSeries[@ID='{0}']/FDSChildren/FDSData/Data/DI", fi_found));

                var t = "";
                // DataType is read only when data items exist. Otherwise t stays empty and the
                // empty list falls into the plain sort branch.
                if (nodes.Count > 0)
                {
                    t = xml.SelectSingleNode(string.Format("/FDSChart/FDSSeries[@ID='{0}']/FDSChildren/FDSData/DataType", fi_found)).InnerText;
                }


                // Get the data
                foreach (XmlNode xn in nodes)
                {
                    if (!xn.InnerText.Equals("") && !xn.InnerText.Equals("@NA"))
                    {
                        var value = xn.InnerText.ToUpper(CultureInfo.InvariantCulture);

                        if (t.Equals("DATE"))
                        {
                            // DATE items are day serials counted from the base date. A serial of 2
                            // gives the base date itself and 3 gives the next day, written as a
                            // current-culture short date.
                            var sDef = new DateTime(1900, 1, 1);
                            sDef = sDef.AddDays(Convert.ToInt32(value) - 2);
                            value = sDef.ToShortDateString();
                        }
                        else if (t.Equals("FLOAT") || t.Equals("DOUBLE"))
                        {
                            // Parses with the invariant culture but writes with the current
                            // culture, so the stored text follows the user's number format.
                            value = Convert.ToDouble(value, CultureInfo.InvariantCulture).ToString();
                        }
                        filterValues.Add(new KeyValuePair<string, object>("Values", value));
                    }
                }

                if (t.Equals("DATE"))
                {
                    double dt;
                    // Date values are sorted only when at least one fails a current-culture double
                    // parse. In that case each value is parsed back with the current short-date
                    // pattern and ordered by OLE date number.
                    if (filterValues.Any(a => !double.TryParse((string)a.Value, out dt)))
                    {
                        filterValues = filterValues.OrderBy(i => DateTime.ParseExact((string)i.Value,
                                                         CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern,
                                                         CultureInfo.CurrentCulture).ToOADate()).ToList();
                    }
                }
                else if (t.Equals("FLOAT") || t.Equals("DOUBLE") || t.Equals("INT"))
                {
                    // INT values were not reformatted above but are still ordered numerically
                    // here, using current-culture conversion.
                    filterValues = filterValues.OrderBy(i => Convert.ToDouble(i.Value)).ToList();
                }
                else
                {
                    // Values are ordered with the default comparer for object, which compares
                    // these strings through their IComparable implementation.
                    filterValues = filterValues.OrderBy(i => i.Value).ToList();
                }
            }

            var filterType = fi.Type;
            var staticResourceManager = _serviceProvider.GetServiceOrThrow<IStaticResourceManager>();
            // Appends every filter defined for this annotation index whose Type equals the
            // requested filter's Type, keyed "FQL" to set them apart from data values.
            foreach (var f in staticResourceManager.AnnotationList.toFilter[annotation])
            {
                if (f.Type.Equals(filterType))
                {
                    filterValues.Add(new KeyValuePair<string, object>("FQL", f));
                }
            }

            // Distinct compares both key and value and keeps the first occurrence, so the sorted
            // order survives.
            return filterValues.Distinct();
        }


        public static Color IntToColor(int color)
        {
            return color.FdsChartAttributeValueToColor();
        }
    }
}
