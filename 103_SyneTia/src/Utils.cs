/*
 * Wraps an external API object for access-code checks, formula evaluation and identifier
 * conversion, turning any exception from it into a false result. Static helpers turn a typeahead
 * selection into a ticker or an IdInfo record: the item's category string picks an expected Type
 * from one table, and only an item whose runtime type is exactly that Type is formatted, with its
 * display label and description then read from two more tables keyed by the Type. Identifier lists
 * are cropped to a limit read from a user-level environment variable, and the user is told by a
 * message box. Constants collects the argument, command and UI strings used elsewhere.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Timers;
using BelreVo.Platform.Presentation.Typeahead;
using BelreVo.Interop.LorraNexAPI;
 
namespace SyneTia
{
    public class Utils
    {
        /// <summary>
        /// Guards the lazy fetch in HasCode; while it is false, every HasCode call asks the API for
        /// the access string again.
        /// </summary>
        private bool m_caccessFetched;
        /// <summary>
        /// Space-separated tokens of the access string, compared whole and case-sensitively against
        /// requested codes.
        /// </summary>
        private List<string> m_caccess;
        /// <summary>
        /// Supplied by the constructor and used by all three instance methods; it is not checked
        /// for null here.
        /// </summary>
        private ILorraNexAPI m_api;

        /// <summary>
        /// Private overload of the public parameterless AllowSetForegroundWindow; the call with an
        /// int argument resolves to this one.
        /// </summary>
        [DllImport("user32.dll")]
        private static extern bool AllowSetForegroundWindow(int dwProcessId);

        public Utils(ILorraNexAPI api)
        {
            m_api = api;
        }

        public bool HasCode(string sCode)
        {
            if( !m_caccessFetched)
            {
                string caccessString = "";
                try
                {
                    // The API returns the access string through an out object, so the 'as' cast
                    // below gives null for any non-string value.
                    object retCaccess;
                    m_api.GetCACCESS( out retCaccess );
                    caccessString = retCaccess as string;
                }
                catch( System.Exception ) { return false; }
                
                // StringSplitOptions.None keeps empty entries, so "AB  CD" gives "AB", "", "CD";
                // the list is fully rebuilt on each fetch.
                m_caccess = caccessString.Split(new[] { " " }, StringSplitOptions.None).ToList();
            }
            
            // An empty code is refused before the wildcard check below, so "" is never granted
            // even to a wildcard holder.
            if (sCode.Length == 0 || m_caccess.Count() == 0)
            {
                return false;
            }
            
            // A list holding the "*BelreVoUser*" entry grants every non-empty code, whatever the
            // rest of the list contains.
            if (m_caccess.Contains("*BelreVoUser*"))
            {
                return true;
            }
            
            // List.Contains uses ordinal string equality, so "abc" does not match "ABC".
            return m_caccess.Contains(sCode);
        }

        /// <summary>
        /// Tag is set only for a non-empty tag and Click is wired only when a handler is given, so
        /// both stay unset otherwise.
        /// </summary>
        public MenuItem CreateMenuItem(string header, RoutedEventHandler handler = null, string tag = "")
        {
            MenuItem menuItem = new MenuItem();
            menuItem.Header = header;
            if( tag.Length > 0 )
            {
                menuItem.Tag = tag;
            }

            if( handler != null )
            {
                menuItem.Click += handler;
            }
            return menuItem;
        }

        /// <summary>
        /// The out list is assigned first so callers always get a list; it stays empty when inputs
        /// are empty or the API call throws.
        /// </summary>
        public bool EvaluateFqlFormula( string sFqlFormula, string sTicker, out List<string> vectResult )
        {
            vectResult = new List<string>();
            if( sFqlFormula.Length == 0 || sTicker.Length == 0 )
            {
                return false;
            }

            object retResult;
            try
            {
                m_api.EvaluateFqlFormula( sFqlFormula, sTicker, out retResult );
            }
            catch( System.Exception ) { return false; }

            // The result array is copied into a new list, so later edits to the list do not touch
            // what the API returned.
            vectResult = new List<string>(retResult as string[]);
            return true;
        }

        /// <summary>
        /// Unlike EvaluateFqlFormula, the inputs are not checked, so an empty list is passed on to
        /// the API as is.
        /// </summary>
        public bool ConvertInputIdents(List<string> vectIdents, bool doStripISO, out List<string> vectConvIdents)
        {
            vectConvIdents = new List<string>();
            object retConvIdents;

            try
            {
                m_api.SymbologyOnlyConversion( vectIdents, doStripISO ? true : false, out retConvIdents );
            }
            catch ( Exception ) { return false; }

            vectConvIdents = new List<string>( retConvIdents as string[] );
            return true;
        }

        /// <summary>
        /// Returns "" unless the item is a TypeaheadDataSetItem whose category is in
        /// m_dictCategoryToType and whose runtime type is exactly the mapped Type.
        /// </summary>
        public static string GetTicker(object inFromTypeahead, IDataSetItemFormatter tickerFormatter)
        {
            if( inFromTypeahead is TypeaheadDataSetItem)
            {
                TypeaheadDataSetItem typeaheadDataSetItem = (inFromTypeahead as TypeaheadDataSetItem);
 
                // A null category becomes "", which maps to UnknownTypeaheadItem, so an
                // uncategorised UnknownTypeaheadItem still gets a ticker.
                string itemCategory = (typeaheadDataSetItem.Category == null) ? "" : typeaheadDataSetItem.Category;

                if( m_dictCategoryToType.ContainsKey( itemCategory ) )
                {
                    Type itemType = m_dictCategoryToType[itemCategory];
                    // Type.Equals is an exact match: an ETF item under category "equity" returns
                    // "", as would a subclass of Equity.
                    if( typeaheadDataSetItem.GetType().Equals(itemType)  )
                    {
                        return tickerFormatter.Format( typeaheadDataSetItem as TypeaheadDataSetItem );
                    }
                }
            }
            return "";
        }

        public static List<string> GetFilteredResults(List<string> results)
        {
            // resultCount is the smaller of the count and the limit; with 8000 results and the
            // default 7500 it is 7500.
            int resultCount = (results.Count() > GetIdentifierLimit()) ? GetIdentifierLimit() : results.Count();
            
            List<string> constrainedResults;
            // If the limit is smaller than the number of results, chop off the excess.
            if( resultCount == results.Count() )
            {
                // The caller gets the same list instance back, not a copy.
                constrainedResults = results;
            }
            else
            {
                // GetRange takes the first resultCount entries in order; MessageBox.Show then
                // blocks the calling thread until the user closes the box.
                constrainedResults = results.GetRange(0, resultCount);
                // Inform the API client of the omission.
                MessageBox.Show(string.Format("Maximum of {0} identifers exceeded.  The identifier list will be cropped to {0} IDs.", resultCount)); 
            }
            return constrainedResults;
        }

        /// <summary>
        /// The variable is read from the user-level environment, not only from this process's own
        /// block, so a value set only in the process is not seen.
        /// </summary>
        public static int GetIdentifierLimit()
        {
            // Default.
            int idLimit = 7500;
            // Accept environment variable override.
            if( Int32.TryParse( Environment.GetEnvironmentVariable( "IDWIDGET_ID_LIMIT", EnvironmentVariableTarget.User ), out idLimit ) == false )
            {
                // TryParse sets idLimit to 0 on failure, so the default is restored here; an unset
                // variable or "abc" gives 7500 and "5000" gives 5000.
                idLimit = 7500;
            }
            return idLimit;
        }

        /// <summary>
        /// ret is always a fresh IdInfo, so on a false return it holds only what was filled before
        /// the return.
        /// </summary>
        internal static bool GetInfo( object inFromTypeahead, out ApiStructs.IdInfo ret, IDataSetItemFormatter tickerFormatter)
        {
            ret = new ApiStructs.IdInfo();
            if (inFromTypeahead is TypeaheadDataSetItem)
            {
                TypeaheadDataSetItem typeaheadDataSetItem = (inFromTypeahead as TypeaheadDataSetItem);
 
                string itemCategory = (typeaheadDataSetItem.Category == null) ? "" : typeaheadDataSetItem.Category;

                // Category keys compare case-sensitively, so "Equity" is not found even though
                // "equity" is.
                if( !m_dictCategoryToType.ContainsKey( itemCategory ) )
                {
                    return false;
                }

                Type itemType = m_dictCategoryToType[itemCategory];
                if( typeaheadDataSetItem.GetType().Equals(itemType)  )
                {
                    // The formatted ticker serves as both display value and output value.
                    ret.m_basicIdInfo.m_displayVal = tickerFormatter.Format( typeaheadDataSetItem as TypeaheadDataSetItem );
                    ret.m_basicIdInfo.m_output = ret.m_basicIdInfo.m_displayVal;
                    // This is the human-readable label, e.g. Equity gives "Public Companies"; Mil
                    // shares that label, so m_class does not identify the type.
                    ret.m_basicIdInfo.m_class = m_dictTypeToCategory[ itemType ];
                    // The description delegate is called up to twice. Taking element [0] keeps the
                    // text before the first tab; for example "A\tB\tC" gives "A".
                    if( m_dictTypeToDescription[itemType](typeaheadDataSetItem).Contains( "\t" ) )
                    {
                        // Some types have translation/other information appended after tab.  Strip it off.
                        ret.m_basicIdInfo.m_name = m_dictTypeToDescription[itemType](typeaheadDataSetItem).Split('\t')[0];
                    }
                    else
                    {
                        // With no tab present the whole description is used.
                        ret.m_basicIdInfo.m_name = m_dictTypeToDescription[itemType](typeaheadDataSetItem);
                    }
                    
                    // An item with a null or empty category that matches UnknownTypeaheadItem gets
                    // ret filled in but still returns false.
                    if( itemCategory != "" )
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Errors from the native call are swallowed and its bool result is ignored, so callers
        /// never learn whether permission was granted.
        /// </summary>
        public static void AllowSetForegroundWindow()
        {
            try
            {
                // Allow any process to set the foreground window.
                AllowSetForegroundWindow(-1);
            }
            catch (System.Exception) { }
        }
        
        /// <summary>
        /// Keys are raw typeahead category strings; the "" key catches items with a null or empty
        /// category. Each Type here also has an entry in the two tables below, which GetInfo
        /// indexes directly, so a new category needs all three entries or GetInfo throws
        /// KeyNotFoundException.
        /// </summary>
        private static Dictionary< string, Type > m_dictCategoryToType = new Dictionary<string, Type>()
        {
            { "commodities", typeof(Commodities) },
            { "pe", typeof(PE) },
            { "people", typeof(People) },
            { "privco", typeof(Privco) },
            { "fixed_income", typeof(FixedIncome) },
            { "yields", typeof(YieldsDataSet) },
            { "mq_forex", typeof(MqForex) },
            { "futures_cc", typeof(FuturesCC) },
            { "countries", typeof(CountriesDataSet) },
            { "mq_etf", typeof(MqEtf) },
            { "mq_mf", typeof(MqMf) },
            { "mq_idx", typeof(MqIdx) },
            { "mil", typeof(Mil) },
            { "equity", typeof(Equity) },
            { "idx", typeof(IDX) },
            { "mf", typeof(MF) },
            { "forex", typeof(Forex) },
            { "etf", typeof(ETF) },
            { "ownership_holders", typeof(OwnershipHoldersDataSet) },
            { "yield_curves", typeof(YieldCurves) },
            { "tullet_rates", typeof(TulletRates) },
            { "sl_econ_sidebar", typeof(SLEcon) },
            { "mf_caccess", typeof(MFCACCESS) },
            { "", typeof(UnknownTypeaheadItem) }
        };
        
        /// <summary>
        /// Each delegate casts with 'as' to its own key type; GetInfo calls one only after the
        /// exact type match, so the cast gives a non-null item.
        /// </summary>
        private static Dictionary< Type, Func< TypeaheadDataSetItem, string > > m_dictTypeToDescription = 
        new Dictionary< Type, Func< TypeaheadDataSetItem, string > >()
        {
            { typeof(Commodities), x => ( x as Commodities).Name },
            { typeof(PE), x => ( x as PE).EntityNameProper },
            { typeof(People), x => ( x as People).FullName },
            { typeof(Privco), x => ( x as Privco).EntityNameProper },
            { typeof(FixedIncome), x => ( x as FixedIncome).IssueName },
            { typeof(YieldsDataSet), x => ( x as YieldsDataSet).Name },
            { typeof(MqForex), x => ( x as MqForex).Description },
            { typeof(FuturesCC), x => ( x as FuturesCC).Name },
            { typeof(CountriesDataSet), x => ( x as CountriesDataSet).Name },
            { typeof(MqEtf), x => ( x as MqEtf).Name },
            { typeof(MqMf), x => ( x as MqMf).Name },
            { typeof(MqIdx), x => ( x as MqIdx).Name },
            { typeof(Mil), x => ( x as Mil).Description },
            { typeof(UnknownTypeaheadItem), x => ( x as UnknownTypeaheadItem).ItemDescription },
            { typeof(Equity), x => ( x as Equity).Name },
            { typeof(Forex), x => ( x as Forex).Name },
            { typeof(IDX), x => ( x as IDX).Name },
            { typeof(MF), x => ( x as MF).Name },
            { typeof(ETF), x => ( x as ETF).Name },
            { typeof(YieldCurves), x => ( x as YieldCurves).Name },
            { typeof(TulletRates), x => ( x as TulletRates).Name },
            { typeof(SLEcon), x => ( x as SLEcon).Description },
            { typeof(MFCACCESS), x => ( x as MFCACCESS).Name },
            { typeof(OwnershipHoldersDataSet), x => ( x as OwnershipHoldersDataSet).TextDescription }
        };

        /// <summary>
        /// Labels are shared by several types ("Forex", "Indices", "Mutual Funds", "Exchtraded
        /// Funds", "Public Companies"), so this table cannot be inverted.
        /// </summary>
        private static Dictionary< Type, string > m_dictTypeToCategory = new Dictionary<Type, string>()
        {
            { typeof(Commodities), "Commodities" },
            { typeof(PE), "Private Equity / Venture Capital" },
            { typeof(People), "People" },
            { typeof(Privco), "Private Companies" },
            { typeof(FixedIncome), "Bonds" },
            { typeof(YieldsDataSet), "Yields" },
            { typeof(MqForex), "Forex" },
            { typeof(FuturesCC), "Futures" },
            { typeof(CountriesDataSet), "Countries" },
            { typeof(MqEtf), "Exchtraded Funds" },
            { typeof(MqMf), "Mutual Funds" },
            { typeof(MqIdx), "Indices" },
            { typeof(Mil), "Public Companies" },
            { typeof(UnknownTypeaheadItem), "Unrecognized" },
            { typeof(Equity), "Public Companies" },
            { typeof(Forex), "Forex" },
            { typeof(IDX), "Indices" },
            { typeof(MF), "Mutual Funds" },
            { typeof(ETF), "Exchtraded Funds" },
            { typeof(YieldCurves), "Yield Curves" },
            { typeof(TulletRates), "Tullet Rates" },
            { typeof(SLEcon), "Economic Estimates" },
            { typeof(MFCACCESS), "CA Mutual Funds" },
            { typeof(OwnershipHoldersDataSet), "Ownership Holders" }
        };
    }

    /// <summary>
    /// Argument names (s_arg), argument values (s_argVal), identifiers (s_id) and commands (s_cmd)
    /// are plain strings with no grouping beyond the prefix.
    /// </summary>
    public class Constants
    {
        public const string s_argValTRUE                    = "TRUE";
        public const string s_argValFALSE                   = "FALSE";
        public const string s_argTYPES                      = "TYPES";
        public const string s_argDBS                        = "DBS";
        public const string s_argIDENT_RESOLUTION           = "IDENT_RESOLUTION";
        public const string s_argDISABLE_NAMES              = "DISABLE_NAMES";
        public const string s_argHIDE_ID_CATEGORIES         = "HIDE_ID_CATEGORIES";
        public const string s_argWIDGET_TITLE               = "WIDGET_TITLE";
        public const string s_argWIDGET_TOOLTIP             = "WIDGET_TOOLTIP";
        public const string s_argWIDGET_WIDTH               = "WIDGET_WIDTH";
        public const string s_argWIDGET_BASIC_MODE          = "WIDGET_BASIC_MODE";
        public const string s_argWIDGET_SCRIPTBUILDER_MODE  = "WIDGET_SCRIPTBUILDER_MODE";
        public const string s_argCUSTOM_APP_STATE_KEY       = "CUSTOM_APP_STATE_KEY";
        public const string s_argALL_COMPANIES              = "ALL_COMPANIES";
        /// <summary>
        /// Same text as s_argALL_COMPANIES, while the selected-portfolios pair below has different
        /// argument and identifier strings.
        /// </summary>
        public const string s_idALL_COMPANIES               = "ALL_COMPANIES";
        public const string s_argALL_SELECTED_PORTS         = "ALL_SELECTED_PORTS";
        public const string s_idALL_SELECTED_PORTS          = "ALL_SELECTED_PORTFOLIOS";
        public const string s_argUSE_COMPOSITE              = "USE_COMPOSITE";
        public const string s_argOPEN_PORTFOLIO             = "OPEN_PORTFOLIO";
        public const string s_argWIDGET_TYPE                = "WIDGET_TYPE";
        public const string s_argValWIDGET_TYPE_COMPARISON  = "WIDGET_TYPE_COMPARISON";
        public const string s_argValWIDGET_TYPE_RELATIVE    = "WIDGET_TYPE_RELATIVE";
        public const string s_argValWIDGET_TYPE_SCRIPT_BUILDER = "WIDGET_TYPE_SCRIPT_BUILDER";
        public const string s_argAPP_CURR_IDENT             = "APP_CURR_IDENT";
        public const string s_argAPP_PRICE_DB               = "APP_PRICE_DB";
        public const string s_argAPP_RETURN_VAL             = "APP_RETURN_VAL";
        public const string s_argAPP_CURRENCY_VAL           = "APP_CURRENCY_VAL";
        public const string s_argBMARK_MENU_TYPE            = "BMARK_MENU_TYPE";
        public const string s_argValBMARK_MENU_FIXED_INCOME = "BMARK_MENU_FIXED_INCOME";
        public const string s_argADD_UNIV_LOOKUP            = "ADD_UNIV_LOOKUP";
        public const string s_argADD_UNIV_CREATE_COMPOSITE  = "ADD_UNIV_CREATE_COMPOSITE";
        public const string s_argADD_EDGAR_LOOKUP           = "ADD_EDGAR_LOOKUP";
        public const string s_argADD_MULTI_IDS_MENU_ITEM    = "ADD_MULTI_IDS_MENU_ITEM";
        public const string s_argSET_MULTI_IDS_MENU_ITEM_STATE    = "SET_MULTI_IDS_MENU_ITEM_STATE";
        public const string s_argREMOVE_SORT_MENU           = "REMOVE_SORT_MENU";
        public const string s_argRESOLVE_ASYNC              = "RESOLVE_ASYNC";
        public const string s_argAPP_MODEL_IL_TYPE_FLAG2    = "IL_VERSION";
        public const string s_argAPP_MODEL_IL_TYPE_FLAG     = "ILTYPESTRING";
        public const string s_argAPP_MODEL_IL_TYPE_FLAG_LEGACY = "ILTYPEpublic const string";
        public const string s_argValAPP_MODEL_IL_TYPE_FLAG_IL3 = "IL3";
        public const string s_argValAPP_MODEL_IL_TYPE_FLAG_IL4 = "IL4";
        public const string s_argValAPP_MODEL_IL_TYPE_FLAG_MIL = "MIL";
        public const string s_argCONTROLLER_ID_LOOKUP_FLAG  = "CONTROLLER_ID_LOOKUP_FLAG";
        public const string s_argUSE_MARQUEE_LOOKUP         = "USE_MARQUEE_LOOKUP";
        
        /// <summary>
        /// Each s_cmdUPDATE_ command is this prefix followed by the matching s_argAPP_ name, e.g.
        /// "UPDATE_" + "APP_PRICE_DB".
        /// </summary>
        public const string s_cmdPrefix             = "UPDATE_";
        public const string s_cmdUPDATE_APP_CURR_IDENT  =  "UPDATE_APP_CURR_IDENT";
        public const string s_cmdUPDATE_APP_PRICE_DB        =  "UPDATE_APP_PRICE_DB";
        public const string s_cmdUPDATE_APP_RETURN_VAL      =  "UPDATE_APP_RETURN_VAL";
        public const string s_cmdUPDATE_APP_CURRENCY_VAL    =  "UPDATE_APP_CURRENCY_VAL";
        public const string s_cmdENABLE_NOTIFICATIONS   = "ENABLE_NOTIFICATIONS";
        public const string s_cmdAPPEND_EDIT_CHAR       = "APPEND_EDIT_CHAR";
        public const string s_cmdSEND_ENTER_KEY         = "SEND_ENTER_KEY";
        public const string s_cmdGET_BENCHMARK_IDENTS   = "GET_BENCHMARK_IDENTS";
        public const string s_cmdGET_BENCHMARK_MENU_ITEMS = "GET_BENCHMARK_MENU_ITEMS";
        public const string s_cmdGET_BENCHMARK_MENU_ITEM_IDENTS = "GET_BENCHMARK_MENU_ITEM_IDENTS";
        public const string s_cmdSET_BENCHMARK_MENU_ITEMS = "SET_BENCHMARK_MENU_ITEMS";
        public const string s_cmdSET_BENCHMARK_MENU_ITEMS_AND_CALC = "SET_BENCHMARK_MENU_ITEMS_AND_CALC";
        
        public const string s_cmdLAUNCH_DLG         = "LAUNCH_DLG";
        public const string s_cmdValIL              = "IL";
        public const string s_cmdValUB_EQUITY       = "UB_EQUITY";    
        public const string s_cmdValUB_DEBT         = "UB_DEBT";      
        public const string s_cmdValCOMPOS_EQUITY   = "COMPOS_EQUITY";
        public const string s_cmdValCOMPOS_DEBT     = "COMPOS_DEBT";  
        public const string s_cmdPARENT             = "PARENT";       
        
        /// <summary>
        /// Texts shown in the widget: default entry text and button tooltips.
        /// </summary>
        public const string s_defaultWidgetText = "Enter ID";
        public const string s_BtnLookupToolTip  = "Launch Identifier Lookup";
        public const string s_RelativeBtnLookupToolTip  = "Select Benchmark";
        public const string s_ComparisonBtnLookupToolTip  = "Select Identifier(s)";
        public const string s_BtnMenuToolTip    = "Additional Options";


        public const string s_TypeaheadExcludesArgName = "TYPEAHEAD_EXCLUDES";
        public const string s_TypeaheadIncludesArgName = "TYPEAHEAD_INCLUDES";
    }

}
