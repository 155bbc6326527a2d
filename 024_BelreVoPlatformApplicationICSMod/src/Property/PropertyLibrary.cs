/*
 * Holds a chart's property categories as ordered type/category pairs and resolves property names
 * against them. ParseString pulls the <...> references out of a formula text, ParseToBaseProperty
 * sorts each one into a series placeholder, a found property or a not-found marker, and
 * EvaluateBaseProperty later expands the placeholders for a given chart object.
 * SetPropertyCategories has to run before the typed accessors or name lookups, because GetCategory
 * returns null for a category that was never added. Attribute changes leave through the
 * SetPropertiesToFdsChart and RemovePropertiesFromFdsChart events, and SaveProperties writes only
 * the user category as XML through the label service.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using static BelreVo.Platform.Application.ICS.General.Globals;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    // Represents the list of properties that are available for use on a chart/tickers
    public class PropertyLibrary : ModelObject 
    {
        /// <summary>
        /// Keyed pairs rather than a dictionary so the order of insertion is kept;
        /// SetPropertyCategories fixes that order as BelreVo, Series, Template, User.
        /// </summary>
        private readonly ObservableCollectionProperty<KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>> _properties;

        /// <summary>
        /// Returns the backing collection itself, so SetPropertyCategories adding through this
        /// property changes _properties.
        /// </summary>
        public IList<KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>> Properties { get { return _properties; } }

        public FdsChartPropertyFormat Format { get; private set; }

        private ICS_State _state;
        private readonly ILabelService _labelService;

        internal PropertyLibrary(IServiceProvider services,
            ICS_State state)
        {
            _state = state;
            // The label service is resolved once here and used later only by SaveProperties.
            _labelService = services.GetServiceOrThrow<ILabelService>();
            _properties = CreateCollection<KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>>("Categories");
         
            this.Format = new FdsChartPropertyFormat();
            
        }
        private BaseFdsChartPropertyCategory GetCategory(FdsChartPropertyCategoryType type)
        {

            // A linear scan where the first pair with the type wins; with no such pair the result
            // is the default, null.
            return this.Properties.Where(kvp => kvp.Key == type).Select(kvp => kvp.Value).FirstOrDefault();

        }

        /// <summary>
        /// The parameters come in a different order from the insertion order: tpc is added before
        /// upc. A second call adds duplicate pairs, and GetCategory keeps returning the first ones.
        /// Children are parsed once all four categories are in the collection.
        /// </summary>
        internal void SetPropertyCategories(BelrevoFdsChartPropertyCategory fpc, SeriesFdsChartPropertyCategory spc, UserFdsChartPropertyCategory upc, TemplateFdsChartPropertyCategory tpc)
        {
            Properties.Add(new KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>(FdsChartPropertyCategoryType.BelreVo, fpc));
            Properties.Add(new KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>(FdsChartPropertyCategoryType.Series, spc));
            Properties.Add(new KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>(FdsChartPropertyCategoryType.Template, tpc));
            Properties.Add(new KeyValuePair<FdsChartPropertyCategoryType, BaseFdsChartPropertyCategory>(FdsChartPropertyCategoryType.User, upc));
            ReparsePropertiesChildren();
        }
        internal void RemoveAllProperties()
        {
            // Real-time requests are cancelled on every category before any of them is cleared.
            foreach(var v in _properties)
            {
                v.Value.CancelRTRequests();
            }

            // ToList runs ClearAll on every category first, and the attributes they return go out
            // in one removal event, which is skipped when the list is empty.
            RaiseRemovePropertiesFromFdsChart(_properties.SelectMany(kvp => kvp.Value.ClearAll()).ToList());

        }

        #region Properties to expose the properties by their types
        /// <summary>
        /// Each typed accessor is null when its category is missing or is stored under another
        /// class, since it uses an "as" cast.
        /// </summary>
        internal BelrevoFdsChartPropertyCategory BelrevoProperties
        {
            get
            {
                return GetCategory(FdsChartPropertyCategoryType.BelreVo) as BelrevoFdsChartPropertyCategory;
            }
        }
        internal SeriesFdsChartPropertyCategory SeriesProperties
        {
            get
            {
                return GetCategory(FdsChartPropertyCategoryType.Series) as SeriesFdsChartPropertyCategory;
            }
           
        }
        internal TemplateFdsChartPropertyCategory TemplateProperties
        {
            get
            {
                return GetCategory(FdsChartPropertyCategoryType.Template) as TemplateFdsChartPropertyCategory;
            }
        }
        internal UserFdsChartPropertyCategory UserProperties
        {
            get
            {
                return GetCategory(FdsChartPropertyCategoryType.User) as UserFdsChartPropertyCategory;
            }
        }
        #endregion

        #region Property Methods
        //This method parses the values in <> (<'PHIST(P/E)','PHIST(P/B)'>) and returns them in a list
        //This is just a basic parse method and dud not resolve the _<_property_>_ any further.
        internal List<BaseFdsChartProperty> ParseToBaseProperty(string val)
        {
            var props = new List<BaseFdsChartProperty>();
            // Each <...> reference becomes one entry, in order and with duplicates kept; for
            // example "<A>+<B>" gives "A" then "B".
            foreach (var s in ParseString(val))
            {
                var seriesProperties = this.SeriesProperties;

                // Series names are checked first. A name the Series category knows as an info or a
                // property, or one matching the series pattern, becomes a
                // DummySeriesFdsChartProperty placeholder, because the series lookup in
                // ConvertDummySeriesProperty needs a chart object.
                if (seriesProperties.PropertyInfoExists(s) || seriesProperties.PropertyExists(s) || Globals.MatchesSeriesPropertyPattern(s))
                {
                    props.Add(new DummySeriesFdsChartProperty(s));
                }
                else
                {
                    // Series is left out of this list because it was handled above. The first
                    // category in the order BelreVo, Template, User that has the name wins.
                    var prop = GetProperty(s, new List<FdsChartPropertyCategoryType>()
                    {
                        FdsChartPropertyCategoryType.BelreVo,
                        FdsChartPropertyCategoryType.Template,
                        FdsChartPropertyCategoryType.User
                    });

                    if (prop != null)
                    {
                        props.Add(prop);
                    }
                    else
                    {
                        // An unresolved name still yields an entry, so the result keeps one item
                        // per reference and callers can see which names were not found.
                        NonExistingFdsChartProperty nep = new NonExistingFdsChartProperty(s);
                        props.Add(nep);
                    }
                }
            }

            return props;
        }
        internal List<FdsChartProperty> ConvertDummySeriesProperty(DummySeriesFdsChartProperty dsp, ICS_Object obj)
        {
            List<FdsChartProperty> list = null;
            // With no object, no series-specific properties are looked up.
            if (obj != null)
            {
                // The series lookup for one object can return several properties.
                list = SeriesProperties.GetProperty(dsp.Name, obj).Cast<FdsChartProperty>().ToList();
            }
            
            if (list == null)
            {
                list = new List<FdsChartProperty>();
            }
          
            // The general lookup across all four categories is appended as well, so one name can
            // yield both series matches and a category property.
            var prop = GetProperty(dsp.Name); //Try other categories to find the property
            if (prop != null)
            {
                list.Add(prop);
            }

            return list;
        }
        internal List<FdsChartProperty> EvaluateBaseProperty(List<BaseFdsChartProperty> props, ICS_Object obj)
        {
            List<FdsChartProperty> list = new List<FdsChartProperty>();
            // Placeholders are expanded and FdsChartProperty entries pass through as they are;
            // entries of any other type are left out of the result.
            foreach(var p in props)
            {
                if(p is DummySeriesFdsChartProperty)
                {
                    list.AddRange(ConvertDummySeriesProperty(p as DummySeriesFdsChartProperty, obj));
                }
                else if(p is FdsChartProperty)
                {
                    list.Add(p as FdsChartProperty);
                }
            }

            return list;
        }
        internal FdsChartProperty GetProperty(string name)
        {
            // The default search order is BelreVo, Series, Template, User.
            return GetProperty(name, new List<FdsChartPropertyCategoryType>()
            {
                FdsChartPropertyCategoryType.BelreVo,
                FdsChartPropertyCategoryType.Series,
                FdsChartPropertyCategoryType.Template,
                FdsChartPropertyCategoryType.User
            });
        }
        internal FdsChartProperty GetProperty(string name, List<FdsChartPropertyCategoryType> types)
        {
            foreach (var type in types)
            {
                // Every listed type must already have a category, because the result of
                // GetCategory is dereferenced here. The first match in list order is returned, or
                // null after all of them miss.
                var prop = this.GetCategory(type).GetProperty(name);
                if (prop != null)
                {
                    return prop;
                }
            }

            return null;
        }
        #endregion
      
        //Process all properties that are found . and _
        internal void ReparsePropertiesChildren()
        {
            foreach(var v in _properties)
            {
                v.Value.ParseChildren();                
            }
        }
        internal event SetOrRemovePropertiesHandler SetPropertiesToFdsChart;
        internal void RaiseSetPropertiesToFdsChart(List<ChartAttribute> attrs)
        {
            // An empty list raises nothing. The handler is copied to a local so an unsubscribe
            // between the null check and the call cannot leave it null.
            if (!attrs.Any()) return;

            SetOrRemovePropertiesHandler handler = SetPropertiesToFdsChart;
            if (handler == null) return;
            handler(attrs);
        }
        internal event SetOrRemovePropertiesHandler RemovePropertiesFromFdsChart;
        internal void RaiseRemovePropertiesFromFdsChart(List<ChartAttribute> attrs)
        {
            if (!attrs.Any()) return;

            SetOrRemovePropertiesHandler handler = RemovePropertiesFromFdsChart;
            if (handler == null) return;
            handler(attrs);
        }

        public IEnumerable<BaseFdsChartPropertyCategory> GetPropertyCategories()
        {
            // The result is evaluated lazily, so it reflects the collection at enumeration time.
            return Properties.Select(propCatPair => propCatPair.Value);
        }
        public void SaveProperties()
        {
            System.IO.StringWriter sw = new System.IO.StringWriter();
            // Writes a Labels root holding a Version element of "1", followed by whatever the user
            // category serializes.
            using (XmlWriter w = XmlWriter.Create(sw))
            {
                w.WriteStartDocument();
                w.WriteStartElement("Labels");
                w.WriteElementString("Version", "1");

                this.UserProperties.SerializeMe(w);

                w.WriteEndElement();
                w.WriteEndDocument();
            }

            // The text is read only after the using block has disposed the writer, which flushes
            // all output into sw. Wait blocks until the save completes.
            _labelService.SaveUserLabelsAsync(sw.ToString()).Wait();
        }
        public List<ChartAttribute> GetAllPropertiesCurrentValues()
        {
            List<ChartAttribute> attrs = new List<ChartAttribute>();
            foreach (var cat in this.Properties)
            {
                foreach (var prop in cat.Value.GetProperties())
                {
                    // Only properties reported as referenced contribute, and each one adds the
                    // attributes from its AddMySelfToChart.
                    if (prop.IsPropertyReferenced())
                    {
                        attrs.AddRange(prop.AddMySelfToChart());
                    }
                }
            }

            return attrs;
        }

       
        
        public static List<string> ParseString(string values)
        {
            // A null or empty input gives an empty list.
            if (string.IsNullOrEmpty(values))
            {
                return new List<string>(0);
            }
            // The pattern captures text between angle brackets that holds no bracket itself.
            // "<<A>>" yields "A", and "<>" is not matched at all, because + needs at least one
            // character.
            return Regex.Matches(values, @"<([^<>]+)>").Cast<Match>()
                                                       .Where(m => !string.IsNullOrEmpty(m.Groups[1].Value))
                                                       .Select(m => m.Groups[1].Value)
                                                       .ToList();
        }

    }
}
