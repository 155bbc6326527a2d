/*
 * Groups a chart's FDS properties into categories and builds them through one factory. The BelreVo
 * and User categories fill themselves from definitions when constructed, and the Template category
 * starts empty. The Series category keeps one shared set of property infos, keyed by undecorated
 * name, plus one property list per series that holds a property for each info. Changes to
 * properties are followed by reparsing on the chart and on the property library. A User property
 * that is removed while chart objects still reference it is handed to the library's
 * TemplateProperties category instead of being dropped.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    /// <summary>
    /// Category whose contents are fixed at construction: every add and remove override does
    /// nothing, and removing by object reports no chart attributes to remove.
    /// </summary>
    public class BelrevoFdsChartPropertyCategory : ChartFdsChartPropertyCategory
    {
        public BelrevoFdsChartPropertyCategory(ICS_State state, IEnumerable<FdsChartPropertyDefinition> input)
          : base(state)
        {
            // LoadProperty runs before _categoryType is assigned, which is harmless because it
            // passes BelreVo explicitly to the factory instead of reading this category's type.
            LoadProperty(input);
            this._categoryType = this.CreateProperty<FdsChartPropertyCategoryType>("CategoryType", FdsChartPropertyCategoryType.BelreVo);
        }

        protected void LoadProperty(IEnumerable<FdsChartPropertyDefinition> input)
        {
            foreach (FdsChartPropertyDefinition definition in input)
            {
                FdsChartProperty obj = FdsChartPropertyFactory.CreatePropertyObject(this._state, definition, FdsChartPropertyCategoryType.BelreVo);
                this.Properties.Add(obj);
            }
        }

        /// <summary>
        /// Ignored, so this category never grows after construction.
        /// </summary>
        public override void AddProperty(FdsChartPropertyDefinition def)
        {
        }

        public override void AddProperty(FdsChartProperty prop)
        {
        }

        public override void RemoveProperty(string name)
        {
        }

        public override List<ChartAttribute> RemoveProperty(FdsChartProperty prop)
        {
            return new List<ChartAttribute>();
        }
        public override void CancelRTRequests()
        {
            foreach (var p in Properties)
            {
                p.CancelRT();
            }
        }
    }

    /// <summary>
    /// Category that starts empty and is filled by AddProperty, including properties that User
    /// categories hand over when they are removed but still referenced.
    /// </summary>
    public class TemplateFdsChartPropertyCategory : ChartFdsChartPropertyCategory
    {
        public TemplateFdsChartPropertyCategory(ICS_State state): base(state)
        {
            this._categoryType = this.CreateProperty<FdsChartPropertyCategoryType>("CategoryType", FdsChartPropertyCategoryType.Template);
        }

        public override void AddProperty(FdsChartPropertyDefinition def)
        {
            // Duplicate names are skipped silently, so the first property added under a name is
            // the one kept.
            if (this.PropertyExists(def.Name))
                return;
            FdsChartProperty p = FdsChartPropertyFactory.CreatePropertyObject(this._state, def, this.Type);
            p.ParseChildren();
            this.Properties.Add(p);
        }

        public override void AddProperty(FdsChartProperty prop)
        {
            // If a property with this name already exists, the argument is not added and the
            // existing one stays.
            FdsChartProperty fp = GetProperty(prop.Name);
            if (fp != null)
            {
                prop = fp;
                return;
            }
            // The incoming property is retagged as Template before it is stored, since it may come
            // from another category. ParseChildren runs only after it is in the list.
            prop.CategoryType = FdsChartPropertyCategoryType.Template;
            this.Properties.Add(prop);
            prop.ParseChildren();
        }

        public override void RemoveProperty(string name)
        {
            FdsChartProperty fp = this.GetProperty(name);
            if (fp == null)
                return;
            // Removal by name is refused while any chart object still references the property.
            if (this._state.GetPropertyReferenceObjects(fp).Count > 0)
                return;
            this.Properties.Remove(fp);
        }

        /// <summary>
        /// The property always leaves the list, but it is detached from the chart only when nothing
        /// references it. Otherwise the returned list of attributes for the caller to remove is
        /// empty.
        /// </summary>
        public override List<ChartAttribute> RemoveProperty(FdsChartProperty prop)
        {
            this.Properties.Remove(prop);
            return this._state.GetPropertyReferenceObjects(prop).Count > 0 ? new List<ChartAttribute>() : prop.RemoveMyselfFromChart();
        }

        public override IEnumerable<ChartAttribute> ClearAll()
        {
            // base.ClearAll runs while Properties still holds its items, and its result is
            // returned after the list is emptied.
            IEnumerable<ChartAttribute> toBeRemoved = base.ClearAll();
            this.Properties.Clear();
            return toBeRemoved;
        }
        public override void CancelRTRequests()
        {
            foreach (var p in Properties)
            {
                p.CancelRT();
            }
        }
    }

    /// <summary>
    /// Category of user-defined labels: it is loaded from definitions, written out as XML, and
    /// adding a definition also fetches data for any objects that reference the new property.
    /// </summary>
    public class UserFdsChartPropertyCategory : ChartFdsChartPropertyCategory
    {
        public UserFdsChartPropertyCategory(ICS_State state, IList<FdsChartPropertyDefinition> input)
          : base(state)
        {
            LoadProperty(input);
            this._categoryType = this.CreateProperty<FdsChartPropertyCategoryType>("CategoryType", FdsChartPropertyCategoryType.User);
        }
        
        protected void LoadProperty(IList<FdsChartPropertyDefinition> input)
        {
            foreach (FdsChartPropertyDefinition definition in input)
            {
                FdsChartProperty obj = FdsChartPropertyFactory.CreatePropertyObject(this._state, definition, FdsChartPropertyCategoryType.User);
                this.Properties.Add(obj);
            }
        }

        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope", Justification = "writer is supposed to be disposed by caller")]
        public void SerializeMe(XmlWriter writer)
        {
            writer.WriteStartElement("UserLabels");
            foreach (FdsChartProperty p in this.Properties)
            {
                writer.WriteStartElement("UserLabel");
                p.SerializeMe(writer);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        public override void AddProperty(FdsChartPropertyDefinition def)
        {
            // The duplicate check goes through the property library's GetProperty, not only this
            // category's list.
            PropertyLibrary pl = this._state.GetPropertyLibrary();
            FdsChartProperty fp = pl.GetProperty(def.Name);
            if (fp != null)
                return;
            fp = FdsChartPropertyFactory.CreatePropertyObject(this._state, def, this.Type);
            this.Properties.Add(fp);
            // Chart and library are reparsed before references are gathered, and nothing more
            // happens when no object references the new property.
            this._state.GetIcsChart().ReparseProperties();
            pl.ReparsePropertiesChildren();
            List<ICS_Object> objList = this._state.GetPropertyReferenceObjects(fp);
            if (objList.Count <= 0)
                return;
            // All requests share one group and one Execute call. For example, with 3 referencing
            // objects there are 3 RequestUpdate calls, one fetch, and then 3 ProcessUpdate calls
            // that read results from the same group.
            DataRequestGroup reqGrp = new DataRequestGroup();
            foreach (ICS_Object obj in objList)
                fp.RequestUpdate(obj, reqGrp);
            this._state.DataFetcher.Execute(reqGrp);
            foreach (ICS_Object obj in objList)
                fp.ProcessUpdate(obj, reqGrp);
        }

        /// <summary>
        /// Unlike the definition overload, this checks names only within this category and does no
        /// reparse or data fetch.
        /// </summary>
        public override void AddProperty(FdsChartProperty prop)
        {
            if (PropertyExists(prop.Name))
                return;
            this.Properties.Add(prop);
            prop.ParseChildren();
        }

        public override void RemoveProperty(string name)
        {
            FdsChartProperty p = this.GetProperty(name);
            if (p == null)
                return;
            // References are counted before removal. A referenced property moves to the library's
            // TemplateProperties so its references still resolve, while an unreferenced one is
            // dropped and the library reparses its children. Neither path detaches it from the
            // chart.
            bool hasRefs = this._state.GetPropertyReferenceObjects(p).Count > 0;
            this.Properties.Remove(p);
            if (hasRefs)
                this._state.GetPropertyLibrary().TemplateProperties.AddProperty(p);
            else
                this._state.GetPropertyLibrary().ReparsePropertiesChildren();
        }

        /// <summary>
        /// Unlike the Template version, this detaches unconditionally and returns the chart
        /// attributes that RemoveMyselfFromChart produced.
        /// </summary>
        public override List<ChartAttribute> RemoveProperty(FdsChartProperty prop)
        {
            this.Properties.Remove(prop);
            return prop.RemoveMyselfFromChart();
        }
        
        public override void CancelRTRequests()
        {
            foreach (var p in Properties)
            {
                p.CancelRT();
            }
        }

        /// <summary>
        /// Rejects names starting with IC_, FDS, SERIES_, USER_, or P followed by digits and an
        /// underscore. For example "P12_x" is invalid while "P_x" and "fds1" are valid, because the
        /// match is case-sensitive.
        /// </summary>
        public static bool IsValidName(string name)
        {
            return !Regex.Match(name, "^(?:IC_|FDS|SERIES_|USER_|P[0-9]+_)").Success;
        }
    }

    /// <summary>
    /// Category that builds one property per series for each shared info. AddSeries instantiates
    /// all known infos for a new series, and AddSeriesPropertyInfo adds a single info to every
    /// series already present.
    /// </summary>
    public class SeriesFdsChartPropertyCategory : BaseFdsChartPropertyCategory
    {
        /// <summary>
        /// The correlation infos found by LoadProperty; CorrelSeriesPropertyInfos wraps this same
        /// list, so later additions show through it.
        /// </summary>
        private readonly IList<CorrelSeriesFdsChartPropertyInfo> _correlSeriesPropertyInfos;
        private readonly ObservableListionaryProperty<ICS_Series, SeriesFdsChartPropertyList> _properties;
        private readonly IDictionary<string, SeriesFdsChartPropertyInfo> SeriesPropertiesInfo;

        private IDictionary<ICS_Series, SeriesFdsChartPropertyList> Properties
        {
            get { return this._properties; }
        }

        public ReadOnlyCollection<CorrelSeriesFdsChartPropertyInfo> CorrelSeriesPropertyInfos;

        public FdsStatsSeriesFdsChartPropertyInfo FDSStatsSeriesPropertyInfo { get; private set; }

        public bool SeriesPropertyInfoLoaded { get; private set; }

        public SeriesFdsChartPropertyCategory(ICS_State state)
          : base(state)
        {
            this.SeriesPropertyInfoLoaded = false;
            this.SeriesPropertiesInfo = new OrderedDictionary<string, SeriesFdsChartPropertyInfo>();
            this._categoryType = this.CreateProperty<FdsChartPropertyCategoryType>("CategoryType", FdsChartPropertyCategoryType.Series);
            this._properties = this.CreateListionary<ICS_Series, SeriesFdsChartPropertyList>("Properties");
            this._correlSeriesPropertyInfos = new List<CorrelSeriesFdsChartPropertyInfo>();
            this.CorrelSeriesPropertyInfos = new ReadOnlyCollection<CorrelSeriesFdsChartPropertyInfo>(this._correlSeriesPropertyInfos);
        }

        /// <summary>
        /// Builds non-editable infos. If several stats infos appear, the last one is kept, and
        /// correlation infos are also collected separately. This does not touch series lists
        /// already created, so only series added afterwards get properties for these infos.
        /// </summary>
        public void LoadProperty(IEnumerable<FdsChartPropertyDefinition> input)
        {
            foreach (FdsChartPropertyDefinition definition in input)
            {
                SeriesFdsChartPropertyInfo spi = FdsChartPropertyFactory.CreateSeriesPropertyInfoObject(this._state, definition, false);
                FdsStatsSeriesFdsChartPropertyInfo statsSPI = spi as FdsStatsSeriesFdsChartPropertyInfo;
                if (statsSPI != null)
                    this.FDSStatsSeriesPropertyInfo = statsSPI;
                CorrelSeriesFdsChartPropertyInfo correlSPI = spi as CorrelSeriesFdsChartPropertyInfo;
                if (correlSPI != null)
                    this._correlSeriesPropertyInfos.Add(correlSPI);
                this.SeriesPropertiesInfo.Add(spi.Name, spi);
            }
            // The stats info receives the full info dictionary only after the loop, once every
            // definition has been registered.
            if (this.FDSStatsSeriesPropertyInfo != null)
                this.FDSStatsSeriesPropertyInfo.SetAllCustomStats(this.SeriesPropertiesInfo);
            this.SeriesPropertyInfoLoaded = true;
        }

        /// <summary>
        /// Only series properties can match, and every series list is searched.
        /// </summary>
        public override bool PropertyExists(FdsChartProperty prop)
        {
            SeriesFdsChartProperty sp = prop as SeriesFdsChartProperty;
            if (sp == null)
                return false;
            return Properties.Any(seriesCol => seriesCol.Value.Contains(sp));
        }

        public override bool PropertyExists(string name)
        {
            return GetProperty(name) != null;
        }

        public bool PropertyInfoExists(string name)
        {
            return this.SeriesPropertiesInfo.ContainsKey(name);
        }

        /// <summary>
        /// Returns the first series property with this decorated name across all series, or null.
        /// </summary>
        public override FdsChartProperty GetProperty(string decoratedName)
        {
            return Properties.Where(seriesCol => seriesCol.Value.ContainsDecoratedName(decoratedName)).Select(seriesCol => seriesCol.Value.GetByDecoratedName(decoratedName)).FirstOrDefault();
        }

        /// <summary>
        /// For a series object this looks only in that series' list, giving zero or one result. Any
        /// other object, including null, collects the match from every series; for example, 3
        /// series that each hold "CORREL" yield 3 properties.
        /// </summary>
        public List<SeriesFdsChartProperty> GetProperty(string name, ICS_Object obj)
        {
            List<SeriesFdsChartProperty> returnList = new List<SeriesFdsChartProperty>();
            if (obj is ICS_Series)
            {
                ICS_Series series = obj as ICS_Series;
                if (!_properties.ContainsKey(series))
                {
                    return returnList;
                }
                SeriesFdsChartPropertyList properties = _properties[series];
                if (properties.ContainsUndecoratedName(name))
                {
                    returnList.Add(properties.GetByUndecoratedName(name));
                }
            }
            else
            {
                foreach (KeyValuePair<ICS_Series, SeriesFdsChartPropertyList> kvp in Properties)
                {
                    if (kvp.Value.ContainsUndecoratedName(name))
                        returnList.Add(kvp.Value.GetByUndecoratedName(name));
                }
            }
            return returnList;
        }

        public SeriesFdsChartPropertyInfo GetSeriesPropertyInfo(string name)
        {
            SeriesFdsChartPropertyInfo value;
            return this.SeriesPropertiesInfo.TryGetValue(name, out value) ? value : null;
        }

        /// <summary>
        /// Adding a series twice is ignored. Otherwise the series gets a new list with one property
        /// per known info, and each property parses its children right after it is added.
        /// </summary>
        public void AddSeries(ICS_Series series)
        {
            if (this.Properties.ContainsKey(series))
                return;
            SeriesFdsChartPropertyList newList = new SeriesFdsChartPropertyList(series);
            this.Properties.Add(series, newList);
            foreach (KeyValuePair<string, SeriesFdsChartPropertyInfo> kvp in this.SeriesPropertiesInfo)
            {
                SeriesFdsChartProperty sp = FdsChartPropertyFactory.CreateSeriesPropertyObject(this._state, kvp.Value, series);
                newList.Add(sp);
                sp.ParseChildren();
            }
        }

        public void RemoveSeries(ICS_Series series)
        {
            if (!this.Properties.ContainsKey(series))
                return;
            this.Properties.Remove(series);
        }
        


        /// <summary>
        /// An existing name is ignored. The new editable info gets a property in every existing
        /// series list, and then the chart and library reparse once for all of them.
        /// </summary>
        public void AddSeriesPropertyInfo(FdsChartPropertyDefinition lb)
        {
            if (this.SeriesPropertiesInfo.ContainsKey(lb.Name))
                return;
            List<IFdsChartProperty> propsList = new List<IFdsChartProperty>();

            SeriesFdsChartPropertyInfo spi = FdsChartPropertyFactory.CreateSeriesPropertyInfoObject(this._state, lb, true);
            this.SeriesPropertiesInfo.Add(spi.Name, spi);

            foreach (SeriesFdsChartPropertyList propsColl in this.Properties.Values)
            {
                SeriesFdsChartProperty sp = FdsChartPropertyFactory.CreateSeriesPropertyObject(this._state, spi, propsColl.Series);
                propsColl.Add(sp);
                propsList.Add(sp);
            }
            _state.GetIcsChart().ReparseProperties();
            this._state.GetPropertyLibrary().ReparsePropertiesChildren();
        }

        /// <summary>
        /// The info is removed first. Each series then detaches and drops its property of that
        /// name, and the collected attributes are announced through the library before the chart
        /// and library reparse.
        /// </summary>
        public void RemoveSeriesPropertyInfo(string undecoratedName)
        {
            if (!this.SeriesPropertiesInfo.ContainsKey(undecoratedName))
                return;
            List<ChartAttribute> chartAttsToRemove = new List<ChartAttribute>();
            List<SeriesFdsChartProperty> propsToRemove = new List<SeriesFdsChartProperty>();
            this.SeriesPropertiesInfo.Remove(undecoratedName);
            foreach (SeriesFdsChartPropertyList propsColl in this.Properties.Values)
            {
                propsToRemove.Add(propsColl.GetByUndecoratedName(undecoratedName));
                chartAttsToRemove.AddRange(propsColl.GetByUndecoratedName(undecoratedName).RemoveMyselfFromChart());
                propsColl.RemoveByUndecoratedName(undecoratedName);
            }
            PropertyLibrary pl = this._state.GetPropertyLibrary();
            pl.RaiseRemovePropertiesFromFdsChart(chartAttsToRemove);
            _state.GetIcsChart().ReparseProperties();
            pl.ReparsePropertiesChildren();
        }

        /// <summary>
        /// Detaches every series property from the chart but leaves all lists intact, returning the
        /// attributes to remove.
        /// </summary>
        public List<ChartAttribute> RemoveAllSeriesPropertyValues()
        {
            List<ChartAttribute> chartAttsToRemove = new List<ChartAttribute>();
            foreach (var propsColl in Properties.Values)
            {
                foreach (SeriesFdsChartProperty sp in propsColl.SeriesProperties)
                {
                    chartAttsToRemove.AddRange(sp.RemoveMyselfFromChart());
                }
            }
            return chartAttsToRemove;
        }

        /// <summary>
        /// Only the component series of the parent that have a list here contribute, and their
        /// properties stay in their lists.
        /// </summary>
        public List<ChartAttribute> GetAllSeriesDecoratedCompPropertyValuesToRemove(ICS_Series parentSeries)
        {
            List<ChartAttribute> chartAttsToRemove = new List<ChartAttribute>();
            foreach (ICS_CompSeries compSeries in parentSeries.GetComps())
            {
                SeriesFdsChartPropertyList propsColl;
                if (Properties.TryGetValue(compSeries, out propsColl))
                {
                    foreach (SeriesFdsChartProperty sp in propsColl.SeriesProperties)
                    {
                        chartAttsToRemove.AddRange(sp.RemoveMyselfFromChart());
                    }
                }
            }
            return chartAttsToRemove;
        }

        public override IEnumerable<ChartAttribute> ClearAll()
        {
            // Properties are detached while the lists are still populated. After clearing,
            // SeriesPropertyInfoLoaded is false, so LoadProperty has to run again before series
            // get any properties.
            List<ChartAttribute> props = this.RemoveAllSeriesPropertyValues();
            this._correlSeriesPropertyInfos.Clear();
            this.SeriesPropertiesInfo.Clear();
            this._properties.Clear();
            this.SeriesPropertyInfoLoaded = false;
            return props;
        }

        public override void CancelRTRequests()
        {
            foreach (var propsColl in this.Properties.Values)
            {
                foreach (var p in propsColl.SeriesProperties)
                {
                    p.CancelRT();
                }
            }
        }

        public override void ParseChildren()
        {
            foreach (var propsColl in this.Properties.Values)
            {
                foreach (var p in propsColl.SeriesProperties)
                {
                    p.ParseChildren();
                }
            }
        }

        public void SetPropertiesToChart(ICS_Series series)
        {
            List<ChartAttribute> chartAtts = new List<ChartAttribute>();
            // An unknown series still raises the set event, with an empty attribute list.
            if (Properties.ContainsKey(series))
            {
                var props = Properties[series];
                if (props != null)
                {
                    foreach (SeriesFdsChartProperty sp in props.SeriesProperties)
                    {
                        chartAtts.AddRange(sp.AddMySelfToChart());
                    }
                }
            }
            this._state.GetPropertyLibrary().RaiseSetPropertiesToFdsChart(chartAtts);

        }

        /// <summary>
        /// Maps an old-style name to the current property name. For each series whose old base name
        /// prefixes dsp.Name, it compares the name exactly with base plus undecorated name: with
        /// base "B" and undecorated "CORREL", "BCORREL" matches and that property's Name is
        /// returned. It returns an empty string when nothing matches.
        /// </summary>
        public string GetV2PropertyNameFromV1(DummySeriesFdsChartProperty dsp)
        {
            if (!Globals.MatchesSeriesPropertyPattern(dsp.Name))
                return string.Empty;
            foreach (SeriesFdsChartPropertyList propsColl in Properties.Values)
            {
                string oldSeriesMappingBasename = SeriesHelpers.GetOldSeriesMappingBaseName(propsColl.Series);
                if (dsp.Name.StartsWith(oldSeriesMappingBasename))
                {
                    foreach (SeriesFdsChartProperty sp in propsColl.SeriesProperties)
                    {
                        if (dsp.Name == oldSeriesMappingBasename + sp.UndecoratedName)
                        {
                            return sp.Name;
                        }
                    }
                }
            }
            return string.Empty;
        }

        public override IEnumerable<FdsChartProperty> GetProperties()
        {
            // Deferred LINQ: flattens all series lists series by series, reflecting their contents
            // at the time of enumeration.
            return Properties.Values.SelectMany(propsColl => propsColl.SeriesProperties.Cast<FdsChartProperty>(), (propsColl, property) => property);
        }
        /// <summary>
        /// Yields at most one property per series, skipping series that lack the name.
        /// </summary>
        public IEnumerable<FdsChartProperty> GetProperties(string undecoratedName)
        {
            return Properties.Values.Where(propsColl => propsColl.ContainsUndecoratedName(undecoratedName)).Select(propsColl => propsColl.GetByUndecoratedName(undecoratedName));
        }
    }

    /// <summary>
    /// Central construction point, so every category gets the concrete type that matches its
    /// definition.
    /// </summary>
    public class FdsChartPropertyFactory
    {
        public static FdsChartProperty CreatePropertyObject(ICS_State state, FdsChartPropertyDefinition def, FdsChartPropertyCategoryType type)
        {
            return new FdsChartProperty(state, def, type);
        }

        public static SeriesFdsChartPropertyInfo CreateSeriesPropertyInfoObject(ICS_State state, FdsChartPropertyDefinition def, bool editable)
        {
            // Names are compared case-insensitively: "CORREL" or "r-squared" gives a correlation
            // info, "FDS_STATS" gives a stats info, and any other name gives a plain info.
            if (string.Equals(def.Name, "CORREL", StringComparison.OrdinalIgnoreCase) || string.Equals(def.Name, "R-SQUARED", StringComparison.OrdinalIgnoreCase))
                return new CorrelSeriesFdsChartPropertyInfo(state, def, editable);
            return string.Equals(def.Name, "FDS_STATS", StringComparison.OrdinalIgnoreCase)
              ? new FdsStatsSeriesFdsChartPropertyInfo(state, def, editable)
              : new SeriesFdsChartPropertyInfo(state, def, editable);
        }

        /// <summary>
        /// The property type follows the runtime type of the info, with plain infos producing base
        /// series properties.
        /// </summary>
        public static SeriesFdsChartProperty CreateSeriesPropertyObject(ICS_State state, SeriesFdsChartPropertyInfo spi, ICS_Series series)
        {
            if (spi is CorrelSeriesFdsChartPropertyInfo)
                return new CorrelSeriesFdsChartProperty(state, series, spi as CorrelSeriesFdsChartPropertyInfo);
            else if (spi is FdsStatsSeriesFdsChartPropertyInfo)
                return new StatsSeriesFdsChartProperty(state, series, spi as FdsStatsSeriesFdsChartPropertyInfo);
            else
                return new SeriesFdsChartProperty(state, series, spi);
        }
    }
}
