/*
 * Drives a WPF typeahead: a non-visual DependencyObject turns its bound query properties into a
 * request and publishes the parsed results as a read-only attached list, which a filter converter
 * trims per category and a style selector styles. Changes to Pattern or AdditionalParams call
 * FetchTypeaheadResults. That method resolves the UI language from a process-wide cache, or from a
 * user settings request when nothing is cached, and only then sends the typeahead request with an
 * Accept-Language header. Each new request cancels the previous one's token, and results are
 * parsed off the UI thread and set on it through the Dispatcher.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Xml;
using BelreVo.Interop.DataService;
using BelreVo.Platform.DataServices;
using Newtonsoft.Json.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Platform.Presentation.Typeahead
{
    /// <summary>
    /// Holds the query inputs as dependency properties so they can be bound, and exposes results
    /// only through the TypeaheadResultsList attached property.
    /// </summary>
    public class BelreVoTypeaheadSearch : DependencyObject
    {
        /// <summary>
        /// The converter made here is reused for every response this instance parses.
        /// </summary>
        public BelreVoTypeaheadSearch()
        {
            _jsonDeserializer = new JsonDeserializationConverter();
        }

        #region ParamOutputOrder
        /// <summary>
        /// Column order handed to the JSON converter along with each response. It takes the value
        /// of SearchParams unless set explicitly.
        /// </summary>
        public string ParamOutputOrder
        {
            get
            {
                return (string)GetValue(ParamOutputOrderProperty);
            }
            set
            {
                SetValue(ParamOutputOrderProperty, value);
            }
        }

        static void OnParamOutputOrderChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            BelreVoTypeaheadSearch odsc = (BelreVoTypeaheadSearch)d;
            string oldParamOutputOrder = (string)e.OldValue;
            string newParamOutputOrder = odsc.ParamOutputOrder;
            odsc.OnParamOutputOrderChanged(oldParamOutputOrder, newParamOutputOrder);
        }

        protected virtual void OnParamOutputOrderChanged(string oldParamOutputOrder, string newParamOutputOrder)
        {

        }

        /// <summary>
        /// A null value is coerced to the current SearchParams, so clearing ParamOutputOrder makes
        /// it take the current search keywords.
        /// </summary>
        static object CoerceParamOutputOrder(DependencyObject d, object value)
        {
            BelreVoTypeaheadSearch odsc = (BelreVoTypeaheadSearch)d;
            string paramOutputOrder = (string)value;
            paramOutputOrder = paramOutputOrder == null ? odsc.SearchParams : paramOutputOrder;
            return paramOutputOrder;
        }

        public static readonly DependencyProperty ParamOutputOrderProperty =
            DependencyProperty.Register("ParamOutputOrder", typeof(string), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(null,
                    new PropertyChangedCallback(OnParamOutputOrderChanged),
                    new CoerceValueCallback(CoerceParamOutputOrder)));
        #endregion

        #region AdditionalParams
        /// <summary>
        /// Extra query text appended verbatim after the format value. When non-empty, it replaces
        /// the two default include clauses.
        /// </summary>
        public string AdditionalParams
        {
            get
            {
                return (string)GetValue(AdditionalParamsProperty);
            }
            set
            {
                SetValue(AdditionalParamsProperty, value);
            }
        }

        public static readonly DependencyProperty AdditionalParamsProperty =
            DependencyProperty.Register("AdditionalParams", typeof(string), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(string.Empty, new PropertyChangedCallback(OnAdditionalParamsChanged)));

        static void OnAdditionalParamsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            BelreVoTypeaheadSearch odsc = (BelreVoTypeaheadSearch)d;
            string oldAdditionalParams = (string)e.OldValue;
            string newAdditionalParams = odsc.AdditionalParams;
            odsc.OnAdditionalParamsChanged(oldAdditionalParams, newAdditionalParams);
        }

        /// <summary>
        /// Any real change queries again, even a change to an empty string, which brings back the
        /// default include clauses.
        /// </summary>
        protected virtual void OnAdditionalParamsChanged(string oldAdditionalParams, string newAdditionalParams)
        {
            if (oldAdditionalParams != newAdditionalParams)
            {
                FetchTypeaheadResults();
            }
        }
        #endregion

        #region Pattern
        public string Pattern
        {
            get
            {
                return (string)GetValue(PatternProperty);
            }
            set
            {
                SetValue(PatternProperty, value);
            }
        }

        public static readonly DependencyProperty PatternProperty =
            DependencyProperty.Register("Pattern", typeof(string), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(null, new PropertyChangedCallback(OnPatternChanged)));

        static void OnPatternChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            BelreVoTypeaheadSearch odsc = (BelreVoTypeaheadSearch)d;
            string oldPattern = (string)e.OldValue;
            string newPattern = odsc.Pattern;
            odsc.OnPatternChanged(oldPattern, newPattern);
        }

        /// <summary>
        /// A null pattern never queries. An empty one still calls FetchTypeaheadResults, which then
        /// clears the result list if a pattern was sent before.
        /// </summary>
        protected virtual void OnPatternChanged(string oldPattern, string newPattern)
        {
            if (oldPattern != newPattern && newPattern != null)
            {
                FetchTypeaheadResults();
            }
        }
        #endregion

        #region SearchParams
        public string SearchParams
        {
            get
            {
                return (string)GetValue(SearchParamsProperty);
            }
            set
            {
                SetValue(SearchParamsProperty, value);
            }
        }

        public static readonly DependencyProperty SearchParamsProperty =
            DependencyProperty.Register("SearchParams", typeof(string), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(null, new PropertyChangedCallback(OnSearchParamsChanged),
                    new CoerceValueCallback(CoerceSearchParams)));

        static void OnSearchParamsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            BelreVoTypeaheadSearch odsc = (BelreVoTypeaheadSearch)d;
            string oldSearchParams = (string)e.OldValue;
            string newSearchParams = odsc.SearchParams;
            odsc.OnSearchParamsChanged(oldSearchParams, newSearchParams);
        }

        protected virtual void OnSearchParamsChanged(string oldSearchParams, string newSearchParams)
        {
            if (ParamOutputOrder == null) //If we're using the output order that was set by the xaml attribute we don't want to overwrite it
            {
                ParamOutputOrder = newSearchParams;
            }
        }

        //Adjust the placement of privco keywords so that the privcos come before the parentheses, if the privcos are requested
        static object CoerceSearchParams(DependencyObject d, object original)
        {
            string stringValue = (string)original;
            // Keywords match only as whole, exact, case-sensitive entries. "a,privco,b" becomes
            // "a,privco,privco_in_registration,privco_pevc_backed,b". "privco,privco_pevc_backed"
            // becomes "privco,privco_in_registration,privco_pevc_backed", because an entry already
            // present stays where it is and only the missing one is inserted.
            List<string> keywords = stringValue.Split(',').ToList();
            List<string> toAdd = new List<string>();
            int privcoIndex = keywords.IndexOf("privco");
            if (privcoIndex > -1)
            {
                string newKeyword = "privco_in_registration";
                if (keywords.IndexOf(newKeyword) == -1)
                    toAdd.Add(newKeyword);
                newKeyword = "privco_pevc_backed";
                if (keywords.IndexOf(newKeyword) == -1)
                    toAdd.Add(newKeyword);

                // Inserting right after the first privco keeps the added keywords next to it. A
                // string without privco is returned unchanged.
                int insertIndex = privcoIndex + 1;
                keywords.InsertRange(insertIndex, toAdd);
                stringValue = String.Join(",", keywords.ToArray());
            }
            return stringValue;
        }
        #endregion

        #region Format
        /// <summary>
        /// Sent lowercased as the format query value; the default Xml gives format=xml.
        /// </summary>
        public BelreVoTypeaheadSearchFormat Format
        {
            get
            {
                return (BelreVoTypeaheadSearchFormat)GetValue(FormatProperty);
            }
            set
            {
                SetValue(FormatProperty, value);
            }
        }

        public static readonly DependencyProperty FormatProperty =
            DependencyProperty.Register("Format", typeof(BelreVoTypeaheadSearchFormat), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(BelreVoTypeaheadSearchFormat.Xml, new PropertyChangedCallback(OnFormatChanged)));

        static void OnFormatChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            BelreVoTypeaheadSearch odsc = (BelreVoTypeaheadSearch)d;
            BelreVoTypeaheadSearchFormat oldFormat = (BelreVoTypeaheadSearchFormat)e.OldValue;
            BelreVoTypeaheadSearchFormat newFormat = odsc.Format;
            odsc.OnFormatChanged(oldFormat, newFormat);
        }

        protected virtual void OnFormatChanged(BelreVoTypeaheadSearchFormat oldFormat, BelreVoTypeaheadSearchFormat newFormat)
        {

        }
        #endregion

        #region TypeaheadResults - read-only, internal
        public static string GetTypeaheadResults(DependencyObject d)
        {
            return (string)d.GetValue(TypeaheadResultsProperty);
        }

        static void SetTypeaheadResults(DependencyObject d, string value)
        {
            d.SetValue(TypeaheadResultsPropertyKey, value);
        }

        static void OnTypeaheadResultsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The change callback throws ArgumentException when the value changes on any object
            // other than a BelreVoTypeaheadSearch.
            if (!(d is BelreVoTypeaheadSearch))
            {
                throw new ArgumentException("d");
            }

            string oldValue = (string)e.OldValue;
            string newValue = (string)d.GetValue(TypeaheadResultsProperty);
        }

        /// <summary>
        /// Registered read-only with a private key, so only this class can write the value. The
        /// default is an empty string.
        /// </summary>
        static readonly DependencyPropertyKey TypeaheadResultsPropertyKey =
            DependencyProperty.RegisterAttachedReadOnly("TypeaheadResults", typeof(string), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata("", OnTypeaheadResultsChanged));

        public static readonly DependencyProperty TypeaheadResultsProperty = TypeaheadResultsPropertyKey.DependencyProperty;
        #endregion

        #region TypeaheadResultsList - read-only, attached
        /// <summary>
        /// Parsed results of the latest successful request, always set on the Dispatcher thread.
        /// Null before the first result and again after the pattern is cleared.
        /// </summary>
        public static List<TypeaheadDataSetItem> GetTypeaheadResultsList(DependencyObject d)
        {
            return (List<TypeaheadDataSetItem>)d.GetValue(TypeaheadResultsListProperty);
        }

        static void SetTypeaheadResultsList(DependencyObject d, List<TypeaheadDataSetItem> value)
        {
            d.SetValue(TypeaheadResultsListPropertyKey, value);
        }

        static readonly DependencyPropertyKey TypeaheadResultsListPropertyKey =
            DependencyProperty.RegisterAttachedReadOnly("TypeaheadResultsList", typeof(List<TypeaheadDataSetItem>), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(null));

        public static readonly DependencyProperty TypeaheadResultsListProperty = TypeaheadResultsListPropertyKey.DependencyProperty;
        #endregion

        #region IsEnabled
        /// <summary>
        /// When false, FetchTypeaheadResults sends nothing. Turning it back on does not query again
        /// by itself, since this property has no change callback.
        /// </summary>
        public bool IsEnabled
        {
            get
            {
                return (bool)GetValue(IsEnabledProperty);
            }
            set
            {
                SetValue(IsEnabledProperty, value);
            }
        }

        public static readonly DependencyProperty IsEnabledProperty =
            DependencyProperty.Register("IsEnabled", typeof(bool), typeof(BelreVoTypeaheadSearch),
                new FrameworkPropertyMetadata(true));
        #endregion

        #region Language Cache
        static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(BelreVoTypeaheadSearch));
        /// <summary>
        /// Static, so the lock and CachedLanguage are shared by every instance. It guards the read
        /// on the calling thread and the write from the settings continuation.
        /// </summary>
        static readonly System.Threading.ReaderWriterLockSlim RwLock = new System.Threading.ReaderWriterLockSlim(System.Threading.LockRecursionPolicy.NoRecursion);
        /// <summary>
        /// Null until the first user settings continuation finishes. After that, fetches skip the
        /// settings request.
        /// </summary>
        static string CachedLanguage = null;

        /// <summary>
        /// Maps UI_LANGUAGE codes from user settings to culture names for Accept-Language. A code
        /// missing here leaves the en-US default.
        /// </summary>
        static readonly IDictionary<string, string> LanguageMappings = new Dictionary<string, string>()
        {
            {"EN", "en-US"},
            {"JP", "ja"},
            {"ZH_S", "zh-Hans"},
            {"ZH_T", "zh-Hant"},
            {"KO", "ko"}
        };
        #endregion

        #region Functions
        /// <summary>
        /// Cancels the in-flight request, if any, without clearing tokenSource.
        /// </summary>
        internal void CancelCurrentSearch()
        {
            if (this.tokenSource != null)
            {
                this.tokenSource.Cancel();
            }
        }

        /// <summary>
        /// Runs on the caller's thread while building the query and starting the language lookup;
        /// the request and its response handling run in task continuations. outputOrder and the
        /// query text are captured now, so property changes made later affect only the next call.
        /// </summary>
        internal void FetchTypeaheadResults()
        {
            string typeaheadPattern = this.Pattern;
            if (this.IsEnabled && !String.IsNullOrEmpty(typeaheadPattern))
            {
                string outputOrder = ParamOutputOrder;
                // With SearchParams "S", Pattern "ab c", Format Xml and no AdditionalParams, the
                // query is
                // app_id=S&pattern=ab%20c&format=xml&include=equity:is_primary:1&include=mil:is_default:3.
                // AdditionalParams follows the format value with no separator added, so it has to
                // start with its own ampersand.
                string typeaheadparams = "app_id=" + SearchParams;

                if (!String.IsNullOrEmpty(AdditionalParams))
                {
                    typeaheadparams += String.Format("&pattern={0}&format={1}{2}",
                    Uri.EscapeDataString(typeaheadPattern),
                    Format.ToString().ToLower(),
                    AdditionalParams);
                }
                else
                {
                    typeaheadparams += String.Format("&pattern={0}&format={1}&include=equity:is_primary:1&include=mil:is_default:3",
                        Uri.EscapeDataString(typeaheadPattern),
                        Format.ToString().ToLower());
                }

                //Language for the Request 'Accept-Language'
                TaskCompletionSource<string> languageAlreadyCached = new TaskCompletionSource<string>();
                
                string language = null;
                try
                {
                    RwLock.EnterReadLock();
                    language = CachedLanguage;
                }
                finally
                {
                    RwLock.ExitReadLock();
                }
                
                if (language != null)
                    languageAlreadyCached.SetResult(language);

                var langTasks = new List<Task<string>>();
                langTasks.Add(languageAlreadyCached.Task);
                
                if (language == null)
                {
                    // Captured by the continuation below, which overwrites it only when the
                    // settings response yields a known UI_LANGUAGE code.
                    language = "en-US"; //defualt to en-US in case we cant fetch the user settings

                    var ue = new ExecutorClass();
                    var ur = ue.CreateRequest("UserSettings", "settings");
                    ur.SetRawParameters(ParameterType_t.SERIAL_PARAM, "section=GUI_GLOBAL_PREFERENCES_V1_01");
                    
                    // Reads UI_LANGUAGE from the JSON body. A parse error is logged and, like a
                    // failed request, keeps the default.
                    langTasks.Add(ue.ExecuteAsync(ur).ContinueWith<string>(userSettingsResponse =>
                    {
                        if(userSettingsResponse.IsCompleted)
                        {
                            if(!userSettingsResponse.IsFaulted && userSettingsResponse.Result.RequestSucceeded())
                            {
                                JObject userSettings = null;
                                try
                                {
                                    userSettings = JObject.Parse(userSettingsResponse.Result.DataAsString);
                                }
                                catch (Newtonsoft.Json.JsonReaderException ex)
                                {
                                    Log.Error("WPF typeahead widget could not parse the user settings", ex);
                                }
                                if (userSettings != null)
                                {
                                    JToken langToken;
                                    if (userSettings.TryGetValue("UI_LANGUAGE", out langToken) && langToken != null && LanguageMappings.ContainsKey(langToken.Value<string>()))
                                    {
                                        language = LanguageMappings[langToken.Value<string>()];
                                    }
                                }
                            }
                            // This check sits inside the IsCompleted branch, which is true for
                            // faulted tasks too. A fault skips the settings above and keeps the
                            // en-US default.
                            if(userSettingsResponse.IsFaulted)
                            {
                                BelreVoTypeaheadSearch.LogTaskException(userSettingsResponse);
                            }
                        }
                        // The cache is written whatever the outcome, so after a failed settings
                        // request every later search in the process uses en-US.
                        try
                        {
                            RwLock.EnterWriteLock();
                            CachedLanguage = language;
                        }
                        finally
                        {
                            RwLock.ExitWriteLock();
                        }
                        return language;
                    }));
                }

                //Wait for a languages request to complete. If it's still cached awaiting that task, and a different one completes, we'll start a new typeahead request with the correct language header
                Task.WhenAny<string>(langTasks).ContinueWith(lang =>
                {
                    // Runs once a language task finishes, which is immediate when a language was
                    // cached. The header value is that task's result.
                    var te = new ExecutorClass();
                    var tr = te.CreateRequest("TypeAhead", "tas.ashx");

                    tr.SetRawParameters(ParameterType_t.SERIAL_PARAM, typeaheadparams);
                    if (lang.Result.IsCompleted)
                    {
                        tr.SetHeader("Accept-Language", lang.Result.Result);
                    }

                    // The previous request's token is cancelled before the new source replaces it,
                    // so only the newest request runs with a live token.
                    if (this.tokenSource != null)
                    {
                        this.tokenSource.Cancel();
                    }
                    this.tokenSource = new CancellationTokenSource();

                    // Recorded so that a later empty Pattern knows there are results to clear.
                    _oldPattern = typeaheadPattern;
                    te.ExecuteAsync(tr, this.tokenSource.Token).ContinueWith(response =>
                    {
                        // Parsing happens on the continuation's thread, before the success check.
                        // Null or empty data reaches the converter as null.
                        string typeaheadResults = response.Result.DataAsString;
                        string jsonData = typeaheadResults != null && typeaheadResults.Length > 0 ? typeaheadResults : null;
                        List<TypeaheadDataSetItem> parsedItems = _jsonDeserializer.Convert(new object[] { jsonData, outputOrder }, null, null, null) as List<TypeaheadDataSetItem>;
                        if (response.Result.RequestSucceeded())
                        {
                            // Invoke blocks this continuation until the Dispatcher has set the
                            // list, because the attached property belongs to the UI thread's
                            // object.
                            this.Dispatcher.Invoke(new Action(() =>
                            {
                                SetTypeaheadResultsList(this, parsedItems);
                            }), System.Windows.Threading.DispatcherPriority.Normal);

                        }
                        else
                        {
                            Log.Error("WPF typeahead widget failed to get response with status code " + response.Result.StatusCode.ToString());
                        }
                    }, TaskContinuationOptions.OnlyOnRanToCompletion); //Executor responses should never be faulted or cancelled 
                });
            }
            else if (typeaheadPattern == "" && !String.IsNullOrEmpty(_oldPattern))
            {
                // Reached for an empty pattern after one was sent: the token is cancelled and
                // dropped, then the list is cleared asynchronously. A null pattern leaves current
                // results alone, as does a non-empty pattern while IsEnabled is false.
                if (this.tokenSource != null)
                {
                    this.tokenSource.Cancel();
                    this.tokenSource = null;
                }

                this.Dispatcher.BeginInvoke(new Action(() => { SetTypeaheadResultsList(this, null); }));
            }
        }

        /// <summary>
        /// Flattens the AggregateException so nested task exceptions are logged as one list.
        /// </summary>
        private static void LogTaskException(Task t)
        {
            if (t.Exception != null)
            {
                Log.Fatal("Exception has been thrown by body of task", t.Exception.Flatten());
            }
        }
        #endregion Functions

        #region Fields
        private const string SwpSection = "GUI_GLOBAL_PREFERENCES_V1_01";
        /// <summary>
        /// Source for the latest typeahead request. It is replaced for each request and set to null
        /// when the pattern is cleared.
        /// </summary>
        private CancellationTokenSource tokenSource;
        private JsonDeserializationConverter _jsonDeserializer;
        /// <summary>
        /// Last pattern sent. It is not reset when results are cleared.
        /// </summary>
        private string _oldPattern;
        #endregion
    }

    /// <summary>
    /// Blank placeholder items get BlankItemStyle and all others TypeaheadComboBoxItemStyle. Each
    /// style is found through the container's resource lookup, and FindResource throws if the key
    /// is missing.
    /// </summary>
    class TypeaheadDataSetItemContainerStyleSelector : StyleSelector
    {
        public override System.Windows.Style SelectStyle(object item, DependencyObject container)
        {
            if (item is BlankItem)
            {
                return (container as ComboBoxItem).FindResource("BlankItemStyle") as System.Windows.Style;
            }
            else
            {
                return (container as ListBoxItem).FindResource("TypeaheadComboBoxItemStyle") as System.Windows.Style;
            }
        }
    }

    /// <summary>
    /// One-way converter that caps how many results each configured category shows. The
    /// per-category cap depends on whether the total count passes NormalStressedThreshold.
    /// </summary>
    [ValueConversion(sourceType: typeof(List<TypeaheadDataSetItem>), targetType: typeof(List<TypeaheadDataSetItem>))]
    class TypeaheadResultsFilterConverter : DependencyObject, IValueConverter
    {
        /// <summary>
        /// Result counts above this value switch to the stressed limits; the default is 50.
        /// </summary>
        public int NormalStressedThreshold
        {
            get { return (int)GetValue(NormalStressedThresholdProperty); }
            set { SetValue(NormalStressedThresholdProperty, value); }
        }

        public static readonly DependencyProperty NormalStressedThresholdProperty =
            DependencyProperty.Register("NormalStressedThreshold", typeof(int), typeof(TypeaheadResultsFilterConverter), new FrameworkPropertyMetadata(50));

        public BelreVoTypeaheadWidgetSettings Settings
        {
            get { return (BelreVoTypeaheadWidgetSettings)GetValue(SettingsProperty); }
            set { SetValue(SettingsProperty, value); }
        }

        /// <summary>
        /// The default settings instance is created once in the metadata, so every converter that
        /// does not set its own shares it.
        /// </summary>
        public static readonly DependencyProperty SettingsProperty =
            DependencyProperty.Register("Settings", typeof(BelreVoTypeaheadWidgetSettings), typeof(TypeaheadResultsFilterConverter), new FrameworkPropertyMetadata(new BelreVoTypeaheadWidgetSettings()));

        /// <summary>
        /// A null or non-list value gives null. With the default threshold, 50 results use
        /// NormalMaxItems and 51 use StressedMaxItems.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var typeaheadItems = value as List<TypeaheadDataSetItem>;
            if (typeaheadItems == null)
            {
                return null;
            }

            var items = new List<TypeaheadDataSetItem>();
            if (typeaheadItems.Count > this.NormalStressedThreshold)
            {
                this.FilterCollection(items, typeaheadItems, ResultsFilterMode.Stressed);
            }
            else
            {
                this.FilterCollection(items, typeaheadItems, ResultsFilterMode.Normal);
            }

            return items;
        }

        /// <summary>
        /// The conversion is one-way; ConvertBack yields no value.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }

        /// <summary>
        /// An unknown mode yields 0, which admits no items of a configured category.
        /// </summary>
        private int GetMaxItems(TypeaheadWidgetCategorySettings catSettings, ResultsFilterMode mode)
        {
            switch (mode)
            {
                case ResultsFilterMode.Normal:
                    return catSettings.NormalMaxItems;
                case ResultsFilterMode.Stressed:
                    return catSettings.StressedMaxItems;
                default:
                    return 0;
            }
        }

        /// <summary>
        /// Items keep their input order, and null items are dropped. Categories with no settings
        /// entry pass without limit. The counter rises for every item of a configured category,
        /// kept or not. With a cap of 2, three items count 1, 2, 3 and only the first two are kept.
        /// With a cap of 0, no counter is created and none are kept.
        /// </summary>
        private void FilterCollection(List<TypeaheadDataSetItem> items, List<TypeaheadDataSetItem> inItems, ResultsFilterMode mode)
        {
            var itemCounts = new Dictionary<string, int>();
            foreach (var item in inItems)
            {
                if (item != null)
                {
                    if (!this.Settings.SettingsLookup.ContainsKey(item.Category))
                    {
                        items.Add(item);
                    }
                    else if (!itemCounts.ContainsKey(item.Category) &&
                                this.GetMaxItems(this.Settings.SettingsLookup[item.Category], mode) > 0)
                    {
                        itemCounts[item.Category] = 1;
                        items.Add(item);
                    }
                    else if (itemCounts.ContainsKey(item.Category))
                    {
                        itemCounts[item.Category]++;
                        if (itemCounts[item.Category] <= this.GetMaxItems(this.Settings.SettingsLookup[item.Category], mode))
                        {
                            items.Add(item);
                        }
                    }
                }
            }
        }
    }
}
