/*
 * Turns real-time datafeed messages into typed topic values. RtTopic creates a subscription
 * through a factory on subscribe, receives its Update events in RtUpdate, maps feed errors and
 * exceptions to TopicErrorType values, and unsubscribes on errors it treats as permanent.
 * RtFieldTopic extracts one field per message, and its subclasses parse that string into a string,
 * int, double or date. Date topics also cache the GMT offset and last trade time from the same
 * messages and combine them with the date field.
 */
using System;
using System.Globalization;
using System.Windows.Threading;
using BelreVo.Interop.EvdaRex;
using BelreVo.Utilities.Atlas;

namespace RtdServer.DataFeed
{
    /// <summary>
    ///   Base Topic for wrapping calls to Datafeed into topic operations
    /// </summary>
    /// <typeparam name = "T">Type of the data returned for the topic</typeparam>
    public abstract class RtTopic<T> : AbstractTopic<T>, IRtObserver
    {
        private readonly ISubscriptionFactory _factory;
        private readonly string _service;
        /// <summary>
        /// Created in SubscribeImpl and used by UnsubscribeImpl, so unsubscribing assumes a prior
        /// subscribe.
        /// </summary>
        private DataFeedSubscription _subscription;

        protected RtTopic(long topicid, string ticker, string service, ISubscriptionFactory subscriptionFactory) :
            base(topicid)
        {
            Ticker = ticker;
            _service = service;
            _factory = subscriptionFactory;
        }

        protected override void SubscribeImpl()
        {
            // The handler is attached before Subscribe is called, so a message arriving right
            // after the request is not missed.
            _subscription = _factory.CreateSubscription(Ticker, Service);
            _subscription.Update += RtUpdate;
            _subscription.Subscribe();
        }

        protected override void UnsubscribeImpl()
        {
            // Detaching first stops further updates from reaching this topic; Dispose then marks
            // the subscription disconnected and asks the helper to unsubscribe.
            _subscription.Update -= RtUpdate;
            _subscription.Dispose();
        }

        public string Service
        {
            get { return _service; }
        }

        #region IRtObserver Members

        /// <summary>
        /// Runs for every non-stale message; every exception is caught so nothing propagates back
        /// into the subscription's event.
        /// </summary>
        public void RtUpdate(object sender, SubscriptionUpdateEventArgs args)
        {
            try
            {
                var msg = args.Message;
                // Access, rename and missing-service errors are treated as permanent and
                // unsubscribe the topic; any other error code only sets a Generic error and keeps
                // the subscription, so a later good message can restore a value.
                if (msg.error)
                {
                    switch (msg.errno)
                    {
                        case rt_errno.RT_E_ACCESS:
                            TypedValue = new TopicValue<T>(TopicErrorType.NotEntitled);
                            Unsubscribe();
                            break;
                        case rt_errno.RT_E_RENAME:
                            TypedValue = new TopicValue<T>(TopicErrorType.TickerRenamed);
                            Unsubscribe();
                            break;
                        case rt_errno.RT_E_NO_SERV:
                            TypedValue = new TopicValue<T>(TopicErrorType.RealtimeMissing);
                            Unsubscribe();
                            break;
                        default:
                            TypedValue = new TopicValue<T>(TopicErrorType.Generic);
                            break;
                    }

                    // Logged at Info for every error code, after the value has been set.
                    Log.Info(
                        string.Format(CultureInfo.InvariantCulture,
                            "Error updating real time value for Ticker: '{0}' and Formula: '{1}', reason: {2}", Ticker,
                            RtpFormula, msg.error_description));
                }
                else
                    UpdateRealTimeData(msg);
            }
            catch (RealTimeFieldMissingException ex)
            {
                // A required field absent from the initial message, either the topic's own field
                // or a cached one in date topics, sets RealTimeFieldMissing and unsubscribes.
                Log.Error(
                    string.Format(CultureInfo.InvariantCulture,
                        "Field '{0}' is missing from the datafeed snapshot message for ticker: '{1}' formula: '{2}'. Fdslive will now unsubscribe this topic from datafeed and fall back on fql if possible.",
                        ex.MissingFieldId, Ticker, RtpFormula), ex);

                TypedValue = new TopicValue<T>(TopicErrorType.RealTimeFieldMissing);
                Unsubscribe();
            }
            catch (DataUnrecoverableException ex)
            {
                // A DataUnrecoverableException from a subclass also ends the subscription, with a
                // Generic error.
                Log.Error(
                    string.Format(CultureInfo.InvariantCulture,
                        "Caught an unrecoverable exception while updating real time value for Ticker: '{0}' and Formula: '{1}'. Fdslive will now unsubscribe this topic from datafeed.",
                        Ticker, RtpFormula), ex);
                TypedValue = new TopicValue<T>(TopicErrorType.Generic);
                Unsubscribe();
            }
            catch (Exception ex)
            {
                // Other failures, such as a parse error in ProcessField, mark the value Generic
                // but keep the subscription alive.
                Log.Warn(
                    string.Format(CultureInfo.InvariantCulture,
                        "Error updating real time value for Ticker: '{0}' and Formula: '{1}'", Ticker,
                        RtpFormula), ex);
                TypedValue = new TopicValue<T>(TopicErrorType.Generic);
            }
        }

        #endregion

        protected abstract void UpdateRealTimeData(IRT_Message msg);
    }

    /// <summary>
    ///   Abstract topic base type for field RT topics
    /// </summary>
    /// <typeparam name = "T">Type of the data returned for the topic</typeparam>
    public abstract class RtFieldTopic<T> : RtTopic<T>
    {
        protected int _fieldId;

        protected RtFieldTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory) :
            base(topicid, ticker, service, subscriptionFactory)
        {
            _fieldId = fieldId;
        }

        /// <summary>
        /// Supplementary data is stored before the field is checked, so date topics have an
        /// up-to-date offset and last time when ProcessField runs.
        /// </summary>
        protected sealed override void UpdateRealTimeData(IRT_Message msg)
        {
            StoreSupplimentaryData(msg);
            if (!msg.exists(_fieldId))
            {
                // Only the initial message must carry the field; later updates that omit it leave
                // the previous value in place.
                if (msg.initial)
                    throw new RealTimeFieldMissingException(_fieldId, null);
                // No error needed since this was a normal update
                return;
            }

            string data = msg.get(_fieldId);
            // An empty field string becomes FieldEmpty without calling ProcessData.
            TypedValue = data == string.Empty ? new TopicValue<T>(TopicErrorType.FieldEmpty) : ProcessData(data);
        }

        protected static string TryGetValueFromDfMsg(IRT_Message msg, int field)
        {
            return msg.get(field);
        }

        protected abstract TopicValue<T> ProcessData(string data);

        /// <summary>
        /// No-op by default; overrides run for every non-error message, even ones lacking the
        /// topic's field.
        /// </summary>
        protected virtual void StoreSupplimentaryData(IRT_Message msg)
        { }
    }

    /// <summary>
    ///   Abstract topic base type for field RT "basic" topics.
    ///   Basic topics have a func value that parses a string input and returns a simple errorless (or with InvalidCreation exception) value
    /// </summary>
    /// <typeparam name = "T">Type of the data returned for the topic</typeparam>
    public abstract class RtBasicFieldTopic<T> : RtFieldTopic<T>
    {
        protected abstract T ProcessField(string data);

        protected RtBasicFieldTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory) :
            base(topicid, ticker, service, fieldId, subscriptionFactory)
        { }

        /// <summary>
        /// Exceptions thrown by ProcessField propagate to RtUpdate, which records a Generic error.
        /// </summary>
        protected override TopicValue<T> ProcessData(string data)
        {
            return new TopicValue<T>(ProcessField(data));
        }
    }

    /// <summary>
    ///   Live representation of data in a specific Datafeed Field
    /// </summary>
    /// <typeparam name = "T">data type of this field/topic</typeparam>
    public abstract class RtAdvancedFieldTopic<T> : RtFieldTopic<T>
    {
        protected RtAdvancedFieldTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory) :
            base(topicid, ticker, service, fieldId, subscriptionFactory)
        { }

        protected override TopicValue<T> ProcessData(string data)
        {
            T result;
            // A false return yields Generic without throwing, unlike RtBasicFieldTopic, where
            // parse failures throw.
            if (!ProcessField(data, out result))
                return new TopicValue<T>(TopicErrorType.Generic);
            return new TopicValue<T>(result);
        }

        protected abstract bool ProcessField(string data, out T result);
    }

    /// <summary>
    ///   Datafeed Real-Time String Topic
    /// </summary>
    public class RtStringTopic : RtBasicFieldTopic<string>
    {
        public delegate string CalculateValue(string data);

        private readonly CalculateValue _calculator;

        public RtStringTopic(long topicid, string ticker, string service, int fieldId,
            ISubscriptionFactory subscriptionFactory, CalculateValue calculator = null)
            : base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            // Without a calculator the raw field string is returned unchanged.
            _calculator = calculator ?? (data => { return data; });
        }

        protected override string ProcessField(string data)
        {
            return _calculator(data);
        }
    }

    /// <summary>
    ///   Datafeed Real-Time Integer Topic
    /// </summary>
    public class RtIntegerTopic : RtBasicFieldTopic<int>
    {
        public RtIntegerTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory) :
            base(topicid, ticker, service, fieldId, subscriptionFactory)
        { }

        protected override int ProcessField(string data)
        {
            return Parser.ParseInt(data);
        }
    }

    /// <summary>
    ///   Datafeed Real-Time Decimal Topic
    /// </summary>
    public class RtDecimalTopic : RtBasicFieldTopic<double>
    {
        public RtDecimalTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory) :
            base(topicid, ticker, service, fieldId, subscriptionFactory)
        { }

        protected override double ProcessField(string data)
        {
            // Uses Parser's decimal style, so a field like "1,234.5" throws and the topic shows
            // Generic.
            return Parser.ParseDouble(data);
        }
    }

    /// <summary>
    ///   RtDateTopics are a bit more complicated than basic topics, because as well as parsing
    ///   a time string at some predetermined Field Id, they in addition require the GMT Offset
    ///   and the LastTick time of the underlying stock, and then can calculate which actual date the
    ///   server/client thinks it is there.
    /// </summary>
    /// <typeparam name = "T">Type of data returned by the topic</typeparam>
    public abstract class RtDateBaseTopic<T> : RtBasicFieldTopic<T>
    {
        /// <summary>
        /// Both caches start as WaitingForData and keep their last value across updates that omit
        /// their field.
        /// </summary>
        private readonly CachedField<TimeSpan> _gmtOffset;
        private readonly CachedField<TimeSpan> _lastTradedTime;

        protected RtDateBaseTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory) :
            base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            _gmtOffset = new CachedField<TimeSpan>(FIDS.GMT_OFFSET, RtTimeHelper.TryParseGmtOffset);
            _lastTradedTime = new CachedField<TimeSpan>(FIDS.LAST_TIME_1, Parser.TryParseTime);
        }

        protected override void StoreSupplimentaryData(IRT_Message msg)
        {
            base.StoreSupplimentaryData(msg);
            // A missing offset or time on the initial message throws RealTimeFieldMissingException
            // from CachedField, which RtUpdate turns into an unsubscribe; a value that fails to
            // parse is cached as Generic instead.
            _gmtOffset.ProcessMessage(msg);
            _lastTradedTime.ProcessMessage(msg);
        }

        protected override T ProcessField(string data)
        {
            // Throws rather than returning an error value when either cache lacks data; RtUpdate
            // catches it and shows Generic.
            if (!_gmtOffset.Value.HasData)
                throw new Exception("GMT Offset could not be obtained from Datafeed, so fdslive cannot calculate the correct date");
            if (!_lastTradedTime.Value.HasData)
                throw new Exception("Time of last trade could not be obtained from Datafeed, so fdslive cannot calculate the correct date");

            // Midnight of the parsed date plus the last trade time, tagged with the feed's offset;
            // e.g. a last time of 09:30 and an offset of -5 hours give 09:30 with offset -05:00.
            // DateTimeOffset throws for offsets beyond 14 hours or not in whole minutes.
            var date = new DateTimeOffset(Parser.ParseDate(data) + _lastTradedTime.Value.TypedData,
                _gmtOffset.Value.TypedData);
            return PrepareDateReturnValue(date);
        }

        protected abstract T PrepareDateReturnValue(DateTimeOffset date);
    }

    /// <summary>
    ///   An Int based RtDateTopic implies some calculation on the passed date
    /// </summary>
    public class RtDateTopic : RtDateBaseTopic<int>
    {
        public delegate int CalculateValue(DateTimeOffset date);

        private readonly CalculateValue _calculator;

        public RtDateTopic(long topicid, string ticker, string service, int fieldId,
            ISubscriptionFactory subscriptionFactory,
            CalculateValue calculator)
            : base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            _calculator = calculator;
        }

        /// <summary>
        /// Passes the combined date to the calculator supplied at construction.
        /// </summary>
        protected override int PrepareDateReturnValue(DateTimeOffset date)
        {
            return _calculator(date);
        }
    }

    /// <summary>
    ///   String based RtDateTopic implies formatting the date before returning it
    /// </summary>
    public class RtFormattedDateTopic : RtDateBaseTopic<object>
    {
        private readonly Constants.DateFormat _format;
        private readonly Func<DateTimeOffset, DateTimeOffset> _timeZoneConverter;

        public RtFormattedDateTopic(long topicid, string ticker, string service, int fieldId,
            ISubscriptionFactory subscriptionFactory, Constants.DateFormat format,
            Func<DateTimeOffset, DateTimeOffset> timeZoneConverter = null)
            : base(topicid, ticker, service, fieldId, subscriptionFactory)
        {
            _timeZoneConverter = timeZoneConverter;
            _format = format;
        }

        protected override object PrepareDateReturnValue(DateTimeOffset date)
        {
            // The optional converter shifts the date, e.g. to another time zone, before it is
            // formatted.
            if (_timeZoneConverter != null)
                date = _timeZoneConverter(date);
            return RtDateHelper.FormatDate(date, _format);
        }
    }
}
