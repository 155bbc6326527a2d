/*
 * Wraps a chart's options element: relative start and end dates, frequency, lock flag, behaviour
 * key, axis info and plots. When built from an element, it walks the plots, their series groups,
 * the series and the series data once and indexes each by name. TryGetSeries, TryGetPlot and
 * TryGetIcsData then answer from those dictionaries without searching the XML. The tables are not
 * rebuilt afterwards, so plots assigned later through the IcsPlots setter are not found by these
 * lookups.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class ICSChartOptions : IcsObject<ICSChartOptionsElement>
    {
        public string ContextRelativeStartDate
        {
            get
            {
                return this.XmlElement.ContextRelativeStartDate;
            }
            set
            {
                this.XmlElement.ContextRelativeStartDate = value;
            }
        }

        public string ContextRelativeEndDate
        {
            get
            {
                return this.XmlElement.ContextRelativeEndDate;
            }
            set
            {
                this.XmlElement.ContextRelativeEndDate = value;
            }
        }

        public string Frequency
        {
            get
            {
                return this.XmlElement.Frequency;
            }
            set
            {
                this.XmlElement.Frequency = value;
            }
        }

        public string IdLocked
        {
            get
            {
                return this.XmlElement.IdLocked;
            }
            set
            {
                this.XmlElement.IdLocked = value;
            }
        }

        public IcsPlots IcsPlots
        {
            get
            {
                // Each read makes a new wrapper, while the lookup tables keep the wrappers made
                // during construction.
                return new IcsPlots(this.XmlElement.IcsPlots);
            }
            set
            {
                // A null value throws NullReferenceException.
                this.XmlElement.IcsPlots = value.XmlElement;
            }
        }

        public string ChartTypeBehaviorKey
        {
            get
            {
                return XmlElement.ChartTypeBehaviorKey;
            }
            set
            {
                XmlElement.ChartTypeBehaviorKey = value;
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

		/// <summary>
		/// Keys use the Dictionary default, an ordinal comparison that is case-sensitive.
		/// </summary>
		private readonly System.Collections.Generic.IDictionary<string, IcsSeries> _seriesTable = new System.Collections.Generic.Dictionary<string, IcsSeries>();
		private readonly System.Collections.Generic.IDictionary<string, IcsPlot> _plotTable = new System.Collections.Generic.Dictionary<string, IcsPlot>();

		/// <summary>
		/// The key is IcsData.Name: the X dimension object id followed directly by the Y dimension
		/// object id.
		/// </summary>
		private readonly System.Collections.Generic.IDictionary<string, IcsData> _dataTable = new System.Collections.Generic.Dictionary<string, IcsData>();

		public bool TryGetSeries(string name, out IcsSeries series)
		{
			// A null name makes the dictionary throw ArgumentNullException.
			return this._seriesTable.TryGetValue(name, out series);
		}

		public bool TryGetPlot(string name, out IcsPlot plot)
		{
			return this._plotTable.TryGetValue(name, out plot);
		}

		public bool TryGetIcsData(string name, out IcsData data)
		{
			return this._dataTable.TryGetValue(name, out data);
		}

		private void BuildLookupTables()
		{
			foreach (IcsPlot plot in this.IcsPlots.Plots)
			{
				// Assigning through the indexer means a later item with a duplicate name replaces
				// the earlier one instead of throwing. A null name throws ArgumentNullException.
				this._plotTable[plot.Name] = plot;

				foreach (SeriesGroup group in plot.SeriesGroups)
				{
					foreach (IcsSeries series in group.Series)
					{
						// Series are indexed across all plots together, so the same series name in
						// two plots keeps only the last one.
						this._seriesTable[series.Name] = series;

						foreach (IcsData data in series.IcsDatas.Datas)
						{
							this._dataTable[data.Name] = data;
						}
					}
				}
			}
		}

		internal ICSChartOptions(ICSChartOptionsElement XmlElement)
			: base(XmlElement)
		{
			// The public constructor also reaches this line through the chained call, building the
			// tables over a new empty element.
			this.BuildLookupTables();
		}

        public ICSChartOptions()
            : this(new ICSChartOptionsElement())
        {
        }
    }
}
