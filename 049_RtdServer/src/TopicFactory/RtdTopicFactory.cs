/*
 * Turns a ticker and an RTD field string into a live topic object. CreateTopic checks the ticker
 * and field, splits the field into a formula name and parameters, and looks up the formula's
 * field-map entry. It then dispatches on that entry's data type to a per-type constructor. Each
 * constructor checks or parses the parameters, resolves the datafeed field id and service name,
 * and picks a calculator or mapping table by formula name to build a datafeed, FQL or hybrid
 * topic. Non-FQL topics are wrapped in a fallback topic when the entry has a backup FQL query.
 */
using System;
using System.Text.RegularExpressions;
using BelreVo.Interop.EvdaRex;
using RtdServer.DataFeed;
using RtdServer.Fql;

namespace RtdServer.TopicFactory
{
    public class RtdTopicFactory
    {
        /// <summary>
        /// Holds the parsed request values so every Construct helper takes one argument instead of
        /// five. Setters are private, so the values are fixed once built.
        /// </summary>
        private class TopicFactoryArguments
        {
            public TopicFactoryArguments(long topicId, string ticker, string formula, string[] parameters, Constants.FieldMapElement fieldMapElement)
            {
                TopicId = topicId;
                Ticker = ticker;
                Formula = formula;
                Parameters = parameters;
                FieldMapElement = fieldMapElement;
            }

            public long TopicId { get; private set; }
            public string Ticker { get; private set; }
            public string Formula { get; private set; }
            public string[] Parameters { get; private set;}
            public Constants.FieldMapElement FieldMapElement { get; private set; }
        }

        /// <summary>
        /// The checks run before any parsing, so a bad ticker or empty field throws
        /// ArgumentException without creating any topic or subscription. An unknown formula also
        /// throws here, through GetFieldMapElement, before any construction starts.
        /// </summary>
        public static ITopic CreateTopic(int topicid, string ticker, string field, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {
            if (string.IsNullOrEmpty(ticker))
            {
                throw new ArgumentException("Ticker argument cannot be empty.");
            }

            if (string.IsNullOrEmpty(field))
            {
                throw new ArgumentException("Formula argument cannot be empty");
            }

            // Indexing the first character is safe only because the empty check above has already
            // run.
            if (ticker[0] == '*')
            {
                throw new ArgumentException("Canadian * tickers are not supported");
            }

            // The pattern is anchored at both ends, so only a ticker of exactly four digits is
            // rejected. "1234" fails here, while "1234-X" passes this check.
            var regex = new Regex(@"^\d{4}$");
            if (regex.IsMatch(ticker))
            {
                throw new ArgumentException("bare Japanese Quick codes are not supported, the region or exchange must be appended");
            }

            // Item1 is used as the formula name for the field-map lookup and the formula switches.
            // Item2 is the parameter array that each constructor checks or parses.
            Tuple<string, string[]> formulaAndParams = FormulaParser.ParseFormula(field);
            string formula = formulaAndParams.Item1;
            string[] parameters = formulaAndParams.Item2;

            Constants.FieldMapElement fieldMapElement = GetFieldMapElement(formula);

            // The field-map entry is resolved once and passed along, so every helper sees the same
            // data type, field id and FQL templates.
            var topicFactoryArgs = new TopicFactoryArguments(topicid, ticker, formula, parameters, fieldMapElement);

            ITopic topic = ConstructTopic(topicFactoryArgs, datafeed, fqlHelper);

            // The topic keeps the original unparsed field text, not the parsed formula name. These
            // values are set after construction, so they land on the outer object, which may be a
            // fallback wrapper.
            topic.RtpFormula = field;
            topic.Ticker = ticker;

            return topic;
        }

        /// <summary>
        /// Every non-FQL data type is passed through ConstructFallbackTopicIfPossible. SimpleFql
        /// and DoubleFql go straight to ConstructFqlTopic and never get a fallback. Each primary
        /// topic is fully built, parameter checks included, before the fallback step runs.
        /// </summary>
        private static ITopic ConstructTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {
            switch (factoryArgs.FieldMapElement.DataType)
            {
                case Constants.FieldDataType.String:
                    return ConstructFallbackTopicIfPossible(ConstructRtStringTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Integer:
                    return ConstructFallbackTopicIfPossible<int>(ConstructRtIntegerTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Decimal:
                    return ConstructFallbackTopicIfPossible<double>(ConstructRtDecimalTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Price:
                    return ConstructFallbackTopicIfPossible(ConstructPriceTopic(factoryArgs, datafeed, fqlHelper), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Change:
                    return ConstructFallbackTopicIfPossible<double>(ConstructChangeTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Date:
                    return ConstructFallbackTopicIfPossible(ConstructDateTopic(factoryArgs, datafeed, fqlHelper), factoryArgs, fqlHelper);

                case Constants.FieldDataType.FormattedDate:
                    return ConstructFallbackTopicIfPossible<object>(ConstructFormattedDateTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Time:
                    return ConstructFallbackTopicIfPossible<object>(ConstructTimeTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Mapping:
                    return ConstructFallbackTopicIfPossible<object>(ConstructMappingTopic(factoryArgs, datafeed), factoryArgs, fqlHelper);

                case Constants.FieldDataType.Hybrid:
                    return ConstructFallbackTopicIfPossible<double>(ConstructHybridTopic(factoryArgs, datafeed, fqlHelper), factoryArgs, fqlHelper);

                case Constants.FieldDataType.SimpleFql:
                case Constants.FieldDataType.DoubleFql:
                    return ConstructFqlTopic(factoryArgs, fqlHelper);

                default:
                    // A data type with no case here throws, even if the field map holds it.
                    throw FormulaConstructException.CreateUnhandledTopicTypeException("ConstructTopic", factoryArgs.FieldMapElement.DataType);
            }
        }

        /// <summary>
        /// An exact FieldMap entry always wins. Failing that, any name starting with "CC_RTP_" gets
        /// a synthetic SimpleFql entry whose query template is the name plus "($ARGSTR$)"; for
        /// example "CC_RTP_ABC" becomes "CC_RTP_ABC($ARGSTR$)". Every other name throws
        /// ArgumentException.
        /// </summary>
        private static Constants.FieldMapElement GetFieldMapElement(string formula)
        {
            Constants.FieldMapElement element;
            if (Constants.FieldMap.TryGetValue(formula, out element))
            {
                return element;
            }

            if (formula.StartsWith("CC_RTP_"))
            {
                return new Constants.FieldMapElement(true, Constants.FieldDataType.SimpleFql, null, formula + "($ARGSTR$)", null);
            }

            throw new ArgumentException("Not a valid FDSLIVE formula.");
        }

        /// <summary>
        /// DataFeedId is nullable. Any datafeed-backed constructor that calls this throws
        /// FormulaConstructException when the entry carries no id.
        /// </summary>
        private static int GetFieldId(Constants.FieldMapElement fieldElement)
        {
            if (!fieldElement.DataFeedId.HasValue)
            {
                throw new FormulaConstructException("Formula does not have an associated Datafeed Field ID.");
            }
            return fieldElement.DataFeedId.Value;
        }

        /// <summary>
        /// Only "RTP_NEWS_HC" and "NEWS_HC" use the news service. Every other formula, including
        /// unknown ones, gets "FDS1".
        /// </summary>
        private static string GetServiceString(string formula)
        {
            return (formula == "RTP_NEWS_HC" || formula == "NEWS_HC") ? "FDS_NEWS" : "FDS1";
        }

        /// <summary>
        /// A null or empty backup query returns the primary topic unchanged. Otherwise the backup
        /// template is filled with the parsed parameters. The result pairs the primary topic with
        /// an FQL topic of the same value type, topic id and ticker.
        /// </summary>
        private static AbstractTopic<T> ConstructFallbackTopicIfPossible<T>(AbstractTopic<T> primaryTopic, TopicFactoryArguments factoryArgs, IFqlSubscriptionFactory fqlHelper)
        {
            string fallbackFql = factoryArgs.FieldMapElement.BackupFqlQuery;
            if (string.IsNullOrEmpty(fallbackFql))
            {
                return primaryTopic;
            }

            fallbackFql = FqlQueryBuilder.ConstructFqlQuery(fallbackFql, factoryArgs.Parameters);

            return new FallbackTopic<T>(factoryArgs.TopicId, primaryTopic, new FqlTemplatedTopic<T>(factoryArgs.TopicId, factoryArgs.Ticker, fallbackFql, fqlHelper));
        }

        /// <summary>
        /// RTP_SET_NA builds an NaTopic from a parsed parameter and never calls GetFieldId, so it
        /// needs no datafeed id. All other string formulas reject parameters. The two
        /// trade-condition names and the short-sale name pass an RtHelper function to the topic;
        /// the default case passes null.
        /// </summary>
        private static AbstractTopic<string> ConstructRtStringTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            switch (factoryArgs.Formula)
            {
                case "RTP_SET_NA":
                    var naValue = ParameterParser.ParseForNaParameter(factoryArgs.Parameters);
                    return new NaTopic(factoryArgs.TopicId, naValue);

                case "RTP_TRADE_CONDITION":
                case "RTP_CONDITION_TRADED":
                    ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
                    return new RtStringTopic(factoryArgs.TopicId, factoryArgs.Ticker, GetServiceString(factoryArgs.Formula), GetFieldId(factoryArgs.FieldMapElement), datafeed, RtHelper.TradeCondition);

                case "RTP_SHORT_SALE_INDICATOR":
                    ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
                    return new RtStringTopic(factoryArgs.TopicId, factoryArgs.Ticker, GetServiceString(factoryArgs.Formula), GetFieldId(factoryArgs.FieldMapElement), datafeed, RtHelper.ShortSaleIndicator);

                default:
                    ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
                    return new RtStringTopic(factoryArgs.TopicId, factoryArgs.Ticker, GetServiceString(factoryArgs.Formula), GetFieldId(factoryArgs.FieldMapElement), datafeed, null);
            }
        }

        /// <summary>
        /// Integer topics accept no parameters; the field id and service come only from the
        /// field-map entry and formula name.
        /// </summary>
        private static RtIntegerTopic ConstructRtIntegerTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
            return new RtIntegerTopic(factoryArgs.TopicId, factoryArgs.Ticker, GetServiceString(factoryArgs.Formula), GetFieldId(factoryArgs.FieldMapElement), datafeed);
        }

        /// <summary>
        /// Decimal topics follow the same rules as integer topics: no parameters, with id and
        /// service taken from the entry.
        /// </summary>
        private static RtDecimalTopic ConstructRtDecimalTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
            return new RtDecimalTopic(factoryArgs.TopicId, factoryArgs.Ticker, GetServiceString(factoryArgs.Formula), GetFieldId(factoryArgs.FieldMapElement), datafeed);
        }

        /// <summary>
        /// The currency is parsed only when the entry allows extra parameters. Otherwise any
        /// parameter throws and the currency is the empty string. Field id and service are resolved
        /// before the formula switch, so a missing id throws for both branches.
        /// </summary>
        private static AbstractTopic<double> ConstructPriceTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {   
            string currencyParameter;
            if (factoryArgs.FieldMapElement.HasExtraParams)
            {
                currencyParameter = ParameterParser.ParseForCurrencyParameter(factoryArgs.Parameters);
            }
            else
            {
                ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
                currencyParameter = string.Empty;
            }

            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            // These open, close, high, low and price formulas become a HybridPriceTopic. It
            // combines the datafeed field with an FQL query whose template is filled with the
            // single currency value.
            switch (factoryArgs.Formula)
            {   
                case "EC_PRICE":
                case "EC_POPEN":
                case "EC_PCLOSE":
                case "EC_PH":
                case "EC_PL":
                case "RTP_PRICE_CLOSE":
                case "PCLOSE":
                    string fql = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, new[] { currencyParameter });
                    return new HybridPriceTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, currencyParameter, fql, fieldId, datafeed, fqlHelper);

                default:
                    // Mid and official-close formulas are flagged single-sided; every other price
                    // formula, for example RTP_PRICE_LOCAL, is two-sided.
                    bool priceIsSingleSided;
                    switch (factoryArgs.Formula)
                    {
                        case "RTP_PRICE_MID":
                        case "MID":
                        case "RTP_PRICE_MID_LOW":
                        case "MID_LOW":
                        case "RTP_PRICE_MID_HIGH":
                        case "MID_HIGH":
                        case "RTP_PRICE_MID_CLOSE":
                        case "RTP_PRICE_OFFICIAL_CLOSE":
                            priceIsSingleSided = true;
                            break;
                        default:
                            priceIsSingleSided = false;
                            break;
                    }

                    // Both lambdas capture the currency string chosen above, so the adjustment
                    // check uses that request's currency. Only RTP_PRICE_LOCAL and P_LOCAL use the
                    // local-price variant.
                    PriceTopic.PriceNeedsCurrencyAdjustment adjustmentFunc;
                    if (factoryArgs.Formula == "RTP_PRICE_LOCAL" || factoryArgs.Formula == "P_LOCAL")
                    {
                        adjustmentFunc = p => RtHelper.LocalPriceNeedsCurrencyAdjustment(p, currencyParameter);
                    }
                    else
                    {
                        adjustmentFunc = p => RtHelper.PriceNeedsCurrencyAdjustment(p, currencyParameter);
                    }
                    
                    return new RtPriceTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, fieldId, datafeed, adjustmentFunc, priceIsSingleSided);
            }
        }

        /// <summary>
        /// Parameters are rejected before the switch. Each formula picks Change or PercentChange
        /// and a pre- or post-market flag; for example RTP_PCHG_POST gives PercentChange with
        /// post-market set to true. A formula the field map marks as Change but that is not listed
        /// here throws.
        /// </summary>
        private static RtChangeTopic ConstructChangeTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            TwoTopicHybridBase.CalculateValue calculator;
            bool priceIsPostMarket;
            switch (factoryArgs.Formula)
            {
                case "1D_CHG":
                    calculator = PriceChangeHelper.PercentChange;
                    priceIsPostMarket = false;
                    break;
                case "RTP_CHG_PRE":
                    calculator = PriceChangeHelper.Change;
                    priceIsPostMarket = false;
                    break;
                case "RTP_PCHG_PRE":
                    calculator = PriceChangeHelper.PercentChange;
                    priceIsPostMarket = false;
                    break;
                case "RTP_CHG_POST":
                    calculator = PriceChangeHelper.Change;
                    priceIsPostMarket = true;
                    break;
                case "RTP_PCHG_POST":
                    calculator = PriceChangeHelper.PercentChange;
                    priceIsPostMarket = true;
                    break;
                default:
                    throw FormulaConstructException.CreateUnhandledTopicException(
                        "ConstructChangeTopic", factoryArgs.Formula);
            }

            return new RtChangeTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, fieldId, datafeed, calculator, priceIsPostMarket);
        }

        /// <summary>
        /// The four 52-week high and low date formulas need an FQL price query, so they go to
        /// ConstructExtremumTopic. Every other date formula is served only from the datafeed. Both
        /// results are returned as an int-valued topic.
        /// </summary>
        private static AbstractTopic<int> ConstructDateTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {
            switch (factoryArgs.Formula)
            {
                case "RTP_PRICE_HIGH_52W_DATE":
                case "RTP_PRICE_LOW_52W_DATE":
                case "RTP_PRICE_HIGH_52W_DATEJ":
                case "RTP_PRICE_LOW_52W_DATEJ":
                    return ConstructExtremumTopic(factoryArgs, datafeed, fqlHelper);

                default:
                    return ConstructRtDateTopic(factoryArgs, datafeed);
            }
        }

        /// <summary>
        /// Parameters are rejected first. Names ending in J pick a Julian calculator. RTP_DATE and
        /// P_DATE, and their J forms, use the Eastern variants, while the LOCAL, settle, expiry and
        /// exchange dates use the plain ones. The two days-to-expiration names use
        /// DaysToExpiration.
        /// </summary>
        private static RtDateTopic ConstructRtDateTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            RtDateTopic.CalculateValue calculator;
            switch (factoryArgs.Formula)
            {
                case "RTP_DATE_LOCAL":
                case "SETTLE_DATE":
                case "RTP_SETTLE_DATE":
                case "EXP_DATE":
                case "RTP_EXP_DATE":
                case "RTP_EXCH_ASK_DATE":
                case "RTP_EXCH_BID_DATE":
                case "RTP_PREV_SETTLE_DATE":
                    calculator = RtDateHelper.Date;
                    break;
                    
                case "RTP_DATEJ_LOCAL":
                case "SETTLE_DATEJ":
                case "EXP_DATEJ":
                case "RTP_EXP_DATEJ":
                case "RTP_SETTLE_DATEJ":
                case "RTP_EXCH_ASK_DATEJ":
                case "RTP_EXCH_BID_DATEJ":
                case "RTP_PREV_SETTLE_DATEJ":
                    calculator = RtDateHelper.DateJulian;
                    break;
                    
                case "RTP_DATE":
                case "P_DATE":
                    calculator = RtDateHelper.DateEastern;
                    break;
                    
                case "RTP_DATEJ":
                case "P_DATEJ":
                    calculator = RtDateHelper.DateEasternJulian;
                    break;
                    
                case "DAYS_TO_EXP":
                case "RTP_DAYS_TO_EXP":
                    calculator = RtDateHelper.DaysToExpiration;
                    break;

                default:
                    throw FormulaConstructException.CreateUnhandledTopicException("ConstructDateTopic",
                        factoryArgs.Formula);
            }

            return new RtDateTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, fieldId, datafeed, calculator);
        }

        /// <summary>
        /// Unlike most constructors, this one parses its parameters as a date format instead of
        /// rejecting them. The field id is resolved before the switch, so a missing id throws
        /// before an unlisted formula does.
        /// </summary>
        private static RtFormattedDateTopic ConstructFormattedDateTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            var format = ParameterParser.ParseForDateFormatParameter(factoryArgs.Parameters);
            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            Func<DateTimeOffset, DateTimeOffset> conversionFunc;
            switch (factoryArgs.Formula)
            {
                case "RTP_DATE_TRADED":
                    conversionFunc = DateTimeHelper.ConvertToEasternTime;
                    break;

                // The identity function keeps the feed's timestamp unconverted for the local
                // variant.
                case "RTP_DATE_TRADED_LOCAL":
                    conversionFunc = date => date;
                    break;

                default:
                    throw FormulaConstructException.CreateUnhandledTopicException("ConstructFormattedDateTopic",
                        factoryArgs.Formula);
            }

            return new RtFormattedDateTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, fieldId, datafeed, format, conversionFunc);
        }

        /// <summary>
        /// Each date formula maps to its 52-week price formula and a calculator. For example,
        /// RTP_PRICE_LOW_52W_DATEJ maps to RTP_PRICE_LOW_52W with LowDateJulian. An unlisted
        /// formula throws before any parameter parsing.
        /// </summary>
        private static ExtremumDateTopic ConstructExtremumTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {
            string highLowFormula;
            ExtremumDateTopic.CalculateValue calculator;
            switch (factoryArgs.Formula)
            {
                case "RTP_PRICE_HIGH_52W_DATE":
                    highLowFormula = "RTP_PRICE_HIGH_52W";
                    calculator = ExtremumHelper.HighDate;
                    break;

                case "RTP_PRICE_LOW_52W_DATE":
                    highLowFormula = "RTP_PRICE_LOW_52W";
                    calculator = ExtremumHelper.LowDate;
                    break;

                case "RTP_PRICE_HIGH_52W_DATEJ":
                    highLowFormula = "RTP_PRICE_HIGH_52W";
                    calculator = ExtremumHelper.HighDateJulian;
                    break;

                case "RTP_PRICE_LOW_52W_DATEJ":
                    highLowFormula = "RTP_PRICE_LOW_52W";
                    calculator = ExtremumHelper.LowDateJulian;
                    break;

                default:
                    throw FormulaConstructException.CreateUnhandledTopicException("ConstructExtremumTopic",
                        factoryArgs.Formula);
            }

            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);
            var currency = ParameterParser.ParseForCurrencyParameter(factoryArgs.Parameters);

            // Both queries are filled with the same currency. The date query uses this formula's
            // template, and the price query uses the price formula's field-map template. That
            // second lookup throws if the price formula has no entry.
            string dateQuery = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, new[] { currency });
            string priceQuery = FqlQueryBuilder.ConstructFqlQuery(GetFieldMapElement(highLowFormula).FqlQuery, new[] { currency });
            
            return new ExtremumDateTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, currency, priceQuery, dateQuery, fieldId, datafeed, fqlHelper, calculator);
        }

        /// <summary>
        /// Parameters are rejected first. Names containing TIMEN pick an N calculator. Non-local
        /// exchange and trade times use the Eastern calculators, and the two MY_ZONE formulas use
        /// the local-time calculators.
        /// </summary>
        private static RtTimeTopic ConstructTimeTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            RtTimeTopic.CalculateValue calculator;
            FIDS? dateField = null;

            // Formulas absent from TimeFormulaDateFieldMap leave dateField null, and the topic is
            // still built with that null date field.
            if (Constants.TimeFormulaDateFieldMap.ContainsKey(factoryArgs.Formula))
            {
                dateField = Constants.TimeFormulaDateFieldMap[factoryArgs.Formula];
            }

            switch (factoryArgs.Formula)
            {

                case "RTP_TIME_LOCAL":
                case "PLT_LOCAL_TIME":
                case "RTP_TIME_PRE":
                case "RTP_TIME_POST":
                case "RTP_TIME_TRADED_LOCAL":
                    calculator = RtTimeHelper.Time;
                    break;

                case "RTP_TIMEN_POST":
                case "RTP_TIMEN_PRE":
                case "RTP_TIMEN_LOCAL":
                case "PLT_LOCAL_TIMEN":
                    calculator = RtTimeHelper.TimeN;
                    break;

                case "RTP_TIME_TRADED":
                case "RTP_TIME":
                case "PLT_TIME":
                case "RTP_TIME_OFFICIAL_CLOSE":
                case "RTP_EXCH_ASK_TIME":
                case "RTP_EXCH_BID_TIME":
                case "RTP_EXCH_LOW_TIME":
                case "RTP_EXCH_MID_TIME":
                case "RTP_EXCH_HIGH_TIME":
                    calculator = RtTimeHelper.EasternTime;
                    break;

                case "RTP_EXCH_ASK_TIMEN":
                case "RTP_EXCH_BID_TIMEN":
                case "RTP_TIMEN":
                case "PLT_TIMEN":
                case "RTP_TIMEN_OFFICIAL_CLOSE":
                    calculator = RtTimeHelper.EasternTimeN;
                    break;

                case "RTP_TIME_MY_ZONE":
                    calculator = RtTimeHelper.LocalTime;
                    break;

                case "RTP_TIMEN_MY_ZONE":
                    calculator = RtTimeHelper.LocalTimeN;
                    break;

                default:
                    throw FormulaConstructException.CreateUnhandledTopicException("ConstructTimeTopic",
                        factoryArgs.Formula);
            }

            return new RtTimeTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, fieldId, dateField, datafeed, calculator);
        }

        /// <summary>
        /// The chosen table is passed as the Lazy wrapper itself, so it is not built here. The four
        /// bid and ask exchange formulas share the US exchange-code table, and any unlisted formula
        /// throws.
        /// </summary>
        private static RtMappingTopic ConstructMappingTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed)
        {
            ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
            
            Lazy<System.Collections.ObjectModel.ReadOnlyDictionary<string, object>> map;
            switch (factoryArgs.Formula)
            {
                case "RTP_EXCH_BID":
                case "RTP_EXCH_ASK":
                case "BID_EXCH":
                case "ASK_EXCH":
                    map = Constants.UsExchCodeToNameMap;
                    break;

                case "RTP_SECURITY_STATUS":
                    map = Constants.SecurityStatusMap;
                    break;

                case "RTP_FIN_STAT":
                    map = Constants.FinancialStatusMap;
                    break;

                case "RTP_FETCH_TYPE":
                    map = Constants.FetchTypeMap;
                    break;

                case "RTP_EX_DATE_STATUS":
                    map = Constants.ExDateStatusMap;
                    break;

                case "RTP_UNCROSSING_COND":
                    map = Constants.UncrossingCondMap;
                    break;

                case "RTP_QUOTE_CONDITION":
                    map = Constants.QuoteCondMap;
                    break;

                case "RTP_TICK":
                    map = Constants.TickConditionMap;
                    break;

                default:
                    throw FormulaConstructException.CreateUnhandledTopicException("ConstructMappingTopic",
                        factoryArgs.Formula);
            }

            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            return new RtMappingTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, fieldId, map, datafeed);
        }

        /// <summary>
        /// The field id and service are resolved before the switch, so a missing id throws before
        /// the parameters are checked. The period-change formulas take no parameters, an empty
        /// currency and PercentChange. The 52-week high and low formulas parse a currency and use
        /// the matching extremum calculator.
        /// </summary>
        private static TwoTopicHybridBase ConstructHybridTopic(TopicFactoryArguments factoryArgs, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {
            var fieldId = GetFieldId(factoryArgs.FieldMapElement);
            var service = GetServiceString(factoryArgs.Formula);

            switch (factoryArgs.Formula)
            {
                case "YTD_CHG":
                case "12M_CHG":
                case "QTD_CHG":
                case "MTD_CHG":
                case "WTD_CHG":
                case "6M_CHG":
                case "3M_CHG":
                case "1M_CHG":
                case "1W_CHG":
                    ParameterParser.ValidateNoParametersAllowed(factoryArgs.Parameters);
                    // The empty array fills the template with no parameter values at all.
                    string fql = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, new string[] { });
                    return new TwoTopicHybrid(factoryArgs.TopicId, factoryArgs.Ticker, service, string.Empty, fql, fieldId, datafeed, fqlHelper, PriceChangeHelper.PercentChange);

                case "RTP_PCHG":
                    return ConstructHybridChangeTopic(factoryArgs, fieldId, service, PriceChangeHelper.PercentChange, datafeed, fqlHelper);

                case "RTP_CHG":
                    return ConstructHybridChangeTopic(factoryArgs, fieldId, service, PriceChangeHelper.Change, datafeed, fqlHelper);

                case "52W_HIGH":
                case "RTP_PRICE_HIGH_52W":
                    var highCurrency = ParameterParser.ParseForCurrencyParameter(factoryArgs.Parameters);
                    string highFql = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, new[] { highCurrency });
                    return new TwoTopicHybrid(factoryArgs.TopicId, factoryArgs.Ticker, service, highCurrency, highFql, fieldId, datafeed, fqlHelper, ExtremumHelper.High);

                case "52W_LOW":
                case "RTP_PRICE_LOW_52W":
                    var lowCurrency = ParameterParser.ParseForCurrencyParameter(factoryArgs.Parameters);
                    string lowFql = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, new[] { lowCurrency });
                    return new TwoTopicHybrid(factoryArgs.TopicId, factoryArgs.Ticker, service, lowCurrency, lowFql, fieldId, datafeed, fqlHelper, ExtremumHelper.Low);

                default:
                    throw FormulaConstructException.CreateUnhandledTopicException("ConstructHybridTopic",
                        factoryArgs.Formula);
            }
        }

        /// <summary>
        /// A date parameter of "0" or empty gives a OneDayChangeTopic, and no FQL query is built.
        /// Any other date fills the FQL template with the full raw parameter array, not just the
        /// date and currency.
        /// </summary>
        private static TwoTopicHybridBase ConstructHybridChangeTopic(TopicFactoryArguments factoryArgs, int fieldId, string service, TwoTopicHybridBase.CalculateValue calculator, ISubscriptionFactory datafeed, IFqlSubscriptionFactory fqlHelper)
        {
            var dateAndCurrency = ParameterParser.ParseForDateAndCurrencyParameters(factoryArgs.Parameters);
            var dateParam = dateAndCurrency.Item1;
            var currencyParam = dateAndCurrency.Item2;

            if (dateParam == "0" || dateParam == string.Empty)
            {
                return new OneDayChangeTopic(factoryArgs.TopicId, factoryArgs.Ticker, service, currencyParam, fieldId, datafeed, fqlHelper, calculator);
            }

            string fql = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, factoryArgs.Parameters);
            return new TwoTopicHybrid(factoryArgs.TopicId, factoryArgs.Ticker, service, currencyParam, fql, fieldId, datafeed, fqlHelper, calculator);
        }

        /// <summary>
        /// The query template is filled with all parsed parameters. SimpleFql gives an untyped
        /// topic and DoubleFql gives a double-valued templated topic. ConstructTopic only sends
        /// these two types here; the default throws for any other.
        /// </summary>
        private static ITopic ConstructFqlTopic(TopicFactoryArguments factoryArgs, IFqlSubscriptionFactory fqlHelper)
        {
            string fql = FqlQueryBuilder.ConstructFqlQuery(factoryArgs.FieldMapElement.FqlQuery, factoryArgs.Parameters);

            switch (factoryArgs.FieldMapElement.DataType)
            {
                case Constants.FieldDataType.SimpleFql:
                    return new FqlSimpleTopic(factoryArgs.TopicId, factoryArgs.Ticker, fql, fqlHelper);

                case Constants.FieldDataType.DoubleFql:
                    return new FqlTemplatedTopic<double>(factoryArgs.TopicId, factoryArgs.Ticker, fql, fqlHelper);

                default:
                    throw FormulaConstructException.CreateUnhandledTopicTypeException("ConstructFqlTopic",
                        factoryArgs.FieldMapElement.DataType);
            }
        }
    }
}
