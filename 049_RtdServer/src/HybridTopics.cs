/*
 * Builds composite topics whose value is derived from other topics. HybridBase attaches one
 * handler to each subtopic and recomputes the value under a lock whenever any subtopic changes.
 * PriceTopic converts a price by multiplying it with an exchange rate topic that it creates on
 * demand. TwoTopicHybridBase passes two values to a supplied calculator, and ExtremumDateTopic
 * feeds three values plus the current time to its calculator. FallbackTopic starts on one topic
 * and switches once to an FQL topic when real-time data is missing.
 */
using System;
using System.Globalization;
using BelreVo.Utilities.Atlas;
using RtdServer.DataFeed;
using RtdServer.Fql;

namespace RtdServer
{
	using System;

	public abstract class HybridBase<T> : AbstractTopic<T>
	{
		/// <summary>
		/// Makes UpdateValue calls triggered by different subtopic notifications run one at a time
		/// for this instance.
		/// </summary>
		private readonly object _valueLock = new object();

		protected HybridBase(long topicId) : base(topicId) { }

		/// <summary>
		/// The handler is attached before Subscribe, so a value raised during subscription is
		/// already seen.
		/// </summary>
		protected void SubscribeSubtopic(ITopic subtopic)
		{
			subtopic.ValueChanged += OnSubtopicValueChanged;
			subtopic.Subscribe();
		}

		protected void UnsubscribeSubtopic(ITopic subtopic)
		{
			subtopic.Unsubscribe();
			subtopic.ValueChanged -= OnSubtopicValueChanged;
		}

		private void OnSubtopicValueChanged(object sender, TopicValueChangedEventArgs topicValueChangedEventArgs)
		{
			lock (_valueLock)
			{
				UpdateValue();
			}
		}

		protected abstract void UpdateValue();
	}


	public abstract class PriceTopic : HybridBase<double>
	{
		public delegate RtHelper.CurrencyAdjustment PriceNeedsCurrencyAdjustment(RtBasicPriceTopic priceTopic);

		private AbstractTopic<double> _exchangeRateTopic;
		private readonly RtBasicPriceTopic _priceTopic;
		private readonly Lazy<RtHelper.CurrencyAdjustment> _needCurrencyAdjustment;

		protected PriceTopic(long topicid, PriceNeedsCurrencyAdjustment needsCurrencyAdjustment, RtBasicPriceTopic priceTopic) : base(topicid)
		{
			// Evaluated on first access, which happens only in AdjustForCurrency, the first time
			// the price has data. If conversion is needed, the exchange rate topic is created and
			// subscribed at that point, inside the locked update. The lambda reads _priceTopic,
			// which is assigned below, before any subscription can trigger an update.
			_needCurrencyAdjustment = new Lazy<RtHelper.CurrencyAdjustment>(() =>
				{
					var result = DetermineCurrencyAdjustment(needsCurrencyAdjustment, priceTopic);
					if (result.AdjustmentNeeded == RtHelper.CurrencyAdjustment.State.Yes)
					{
						_exchangeRateTopic = CreateExchangeRateTopic(_priceTopic.PriceCurrency,
							result.CurrencyDesired);
						SubscribeSubtopic(_exchangeRateTopic);
					}
					return result;
				}
			);
			_priceTopic = priceTopic;
		}

		protected abstract AbstractTopic<double> CreateExchangeRateTopic(string primaryCurrency, string desiredCurrency);

		protected override void SubscribeImpl()
		{
			SubscribeSubtopic(_priceTopic);
			// The exchange rate topic exists only after the lazy value has been evaluated, so a
			// re-subscription restores it here, while a first subscription has none to restore.
			if (_exchangeRateTopic != null)
			{
				SubscribeSubtopic(_exchangeRateTopic);
			}
		}

		protected override void UnsubscribeImpl()
		{
			UnsubscribeSubtopic(_priceTopic);
			if (_exchangeRateTopic != null)
			{
				UnsubscribeSubtopic(_exchangeRateTopic);
			}
		}

		protected sealed override void UpdateValue()
		{
			var price = _priceTopic.TypedValue;
			// Values without data, such as errors, pass through unconverted and do not trigger the
			// currency decision.
			TypedValue = price.HasData ? AdjustForCurrency(price) : price;
		}

		private TopicValue<double> AdjustForCurrency(TopicValue<double> rawPrice)
		{
			switch (_needCurrencyAdjustment.Value.AdjustmentNeeded)
			{
				case RtHelper.CurrencyAdjustment.State.Yes:
					// Example: a raw price of 100 and an exchange rate of 1.25 give 125; if the
					// rate has no data yet, the result is a generic error.
					return _exchangeRateTopic.TypedValue.HasData
						? new TopicValue<double>(rawPrice.TypedData*_exchangeRateTopic.TypedValue.TypedData)
						: new TopicValue<double>(TopicErrorType.Generic);
				case RtHelper.CurrencyAdjustment.State.No:
					return rawPrice;
				// The error states reported by the delegate end here as a generic error value.
				default:
					return new TopicValue<double>(TopicErrorType.Generic);
			}
		}

		/// <summary>
		/// Only logs the delegate's outcome; the result is returned unchanged, so error states
		/// still reach AdjustForCurrency.
		/// </summary>
		private static RtHelper.CurrencyAdjustment DetermineCurrencyAdjustment(
			PriceNeedsCurrencyAdjustment needsCurrencyAdjustment,
			RtBasicPriceTopic priceTopic)
		{
			var result = needsCurrencyAdjustment(priceTopic);
			switch (result.AdjustmentNeeded)
			{
				case RtHelper.CurrencyAdjustment.State.Yes:
				case RtHelper.CurrencyAdjustment.State.No:
					break;
				case RtHelper.CurrencyAdjustment.State.ErrorSecurityTypeMissing:
				case RtHelper.CurrencyAdjustment.State.ErrorCurrencyMissing:
					Log.Error(String.Format(CultureInfo.InvariantCulture, 
						"Currency conversion unknown for ticker {0} because {1}", 
						priceTopic.Ticker, result.AdjustmentNeeded));
					break;
				default:
					Log.Error(String.Format(CultureInfo.InvariantCulture, 
						"Unknown value for NeedsCurrencyAdjustment: {0}", result.AdjustmentNeeded));
					break;
			}
			return result;
		}
	}


	/// <summary>
	/// A price read from the data feed, converted when needed by a data-feed exchange rate topic
	/// that shares this topic id.
	/// </summary>
	public class RtPriceTopic : PriceTopic
	{
		private readonly ISubscriptionFactory _subscriptionFactory;

		public RtPriceTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory, PriceNeedsCurrencyAdjustment needsCurrencyAdjustment, bool convertZeroToNa) : base(topicid, needsCurrencyAdjustment, new RtBasicPriceTopic(topicid, ticker, service, fieldId, subscriptionFactory, convertZeroToNa))
		{
			_subscriptionFactory = subscriptionFactory;
		}

		protected override AbstractTopic<double> CreateExchangeRateTopic(string primaryCurrency, string desiredCurrency)
		{
			return new RtExchangeRateTopic(TopicId, primaryCurrency, desiredCurrency, _subscriptionFactory);
		}

	}


	/// <summary>
	/// A price whose exchange rate comes from an FQL query template instead of the data feed.
	/// </summary>
	public class HybridPriceTopic : PriceTopic
	{
		private readonly IFqlSubscriptionFactory _fqlHelper;
		private readonly string _fqlQuery;
		private readonly string _ticker;

		/// <summary>
		/// Builds the underlying price topic without converting zero to NA.
		/// </summary>
		public HybridPriceTopic(long topicId, string ticker, string service, string currencyParam, string fqlQuery, int fieldId, ISubscriptionFactory subscriptionFactory, IFqlSubscriptionFactory fqlHelper) : this(topicId, ticker, currencyParam, fqlQuery, new RtBasicPriceTopic(topicId, ticker, service, fieldId, subscriptionFactory, false), fqlHelper) {}

		public HybridPriceTopic(long topicId, string ticker, string currencyParam, string fqlQuery, RtBasicPriceTopic priceTopic, IFqlSubscriptionFactory fqlHelper) : base(topicId, p => RtHelper.PriceNeedsCurrencyAdjustment(p, currencyParam), priceTopic)
		{
			_ticker = ticker;
			_fqlHelper = fqlHelper;
			_fqlQuery = fqlQuery;
		}

		protected override AbstractTopic<double> CreateExchangeRateTopic(string primaryCurrency, string desiredCurrency)
		{
			// Only $PRIMCURR$ is replaced here, using the price's own currency.
			return new FqlTemplatedTopic<double>(TopicId, _ticker, _fqlQuery.Replace("$PRIMCURR$", primaryCurrency), _fqlHelper);
		}
	}


	public abstract class TwoTopicHybridBase : HybridBase<double>
	{
		/// <summary>
		/// The calculator receives both current values whenever either subtopic changes, including
		/// values that carry no data yet.
		/// </summary>
		public delegate TopicValue<double> CalculateValue(TopicValue<double> firstValue, TopicValue<double> secondValue);
		private readonly AbstractTopic<double> _topic1;
		private readonly AbstractTopic<double> _topic2;
		private readonly CalculateValue _calculator;

		protected TwoTopicHybridBase(long topicid, AbstractTopic<double> topic1, AbstractTopic<double> topic2, CalculateValue calculator) : base(topicid)
		{
			_calculator = calculator;
			_topic1 = topic1;
			_topic2 = topic2;
		}

		protected override void SubscribeImpl()
		{
			SubscribeSubtopic(_topic1);
			SubscribeSubtopic(_topic2);
		}

		protected override void UnsubscribeImpl()
		{
			UnsubscribeSubtopic(_topic1);
			UnsubscribeSubtopic(_topic2);
		}

		protected sealed override void UpdateValue()
		{
			TypedValue = _calculator(_topic1.TypedValue, _topic2.TypedValue);
		}
	}

	public class TwoTopicHybrid : TwoTopicHybridBase
	{
		/// <summary>
		/// Pairs a real-time price, adjusted by the currencyParam rule, with an FQL topic built
		/// from the raw query.
		/// </summary>
		public TwoTopicHybrid(long topicid, string ticker, string service, string currencyParam, string fqlQuery, int fieldId, ISubscriptionFactory subscriptionFactory, IFqlSubscriptionFactory fqlHelper, CalculateValue calculator) : base(topicid, new RtPriceTopic(topicid, ticker, service, fieldId, subscriptionFactory, p => RtHelper.PriceNeedsCurrencyAdjustment(p, currencyParam), false), new FqlTemplatedTopic<double>(topicid, ticker, fqlQuery, fqlHelper), calculator) { }
	}

	public class RtChangeTopic : TwoTopicHybridBase
	{
		/// <summary>
		/// Compares the basic price, with no currency conversion, against the last price topic.
		/// </summary>
		public RtChangeTopic(long topicid, string ticker, string service, int fieldId, ISubscriptionFactory subscriptionFactory, CalculateValue calculator, bool postMarket) : base(topicid, new RtBasicPriceTopic(topicid, ticker, service, fieldId, subscriptionFactory, false), new RtLastPriceTopic(topicid, ticker, service, subscriptionFactory, postMarket), calculator) { }

	}

	public class OneDayChangeTopic : TwoTopicHybridBase
	{
		/// <summary>
		/// Both sides use the same currencyParam rule: the first through the usual price
		/// adjustment, the second by converting the last price, when needed, through P_EXCH_RATE.
		/// Example: with currencyParam EUR and a USD-priced ticker, the query becomes
		/// P_EXCH_RATE(USD,EUR,0).
		/// </summary>
		public OneDayChangeTopic(long topicId, string ticker, string service, string currencyParam, int fieldId, ISubscriptionFactory subscriptionFactory, IFqlSubscriptionFactory fqlHelper, CalculateValue calculator) : base(topicId, new RtPriceTopic(topicId, ticker, service, fieldId, subscriptionFactory, p => RtHelper.PriceNeedsCurrencyAdjustment(p, currencyParam), false), new HybridPriceTopic(topicId, ticker, currencyParam, @"P_EXCH_RATE($PRIMCURR$,$CURR$,0)".Replace("$CURR$", currencyParam), new RtLastPriceTopic(topicId, ticker, service, subscriptionFactory, false), fqlHelper), calculator)
		{
		}
	}


	public class ExtremumDateTopic : HybridBase<int>
	{
		/// <summary>
		/// The calculator gets the current price, the time of the update, and the FQL extremum
		/// value and date.
		/// </summary>
		public delegate TopicValue<int> CalculateValue(TopicValue<double> currentPrice, DateTimeOffset currentDate, TopicValue<double> extremumPrice, TopicValue<int> extremumDate);
		private readonly AbstractTopic<double> _price;
		private readonly AbstractTopic<double> _extremum;
		private readonly AbstractTopic<int> _extremumDate;
		private readonly CalculateValue _calculator;

		public ExtremumDateTopic(long topicId, string ticker, string service, string currencyParam, string extremumValueQuery, string extremumDateQuery, int fieldId, ISubscriptionFactory subscriptionFactory, IFqlSubscriptionFactory fqlHelper, CalculateValue calculator) : base(topicId)
		{
			_calculator = calculator;
			_price = new RtPriceTopic(topicId, ticker, service, fieldId, subscriptionFactory, p => RtHelper.PriceNeedsCurrencyAdjustment(p, currencyParam), false);
			_extremum = new FqlTemplatedTopic<double>(topicId, ticker, extremumValueQuery, fqlHelper);
			_extremumDate = new FqlTemplatedTopic<int>(topicId, ticker, extremumDateQuery, fqlHelper);
		}

		protected override void SubscribeImpl()
		{
			SubscribeSubtopic(_extremum);
			SubscribeSubtopic(_price);
			SubscribeSubtopic(_extremumDate);
		}

		protected override void UnsubscribeImpl()
		{
			UnsubscribeSubtopic(_price);
			UnsubscribeSubtopic(_extremum);
			UnsubscribeSubtopic(_extremumDate);
		}

		protected override void UpdateValue()
		{
			// DateTimeOffset.Now is read on every update, so the calculator sees the time of the
			// latest notification.
			TypedValue = _calculator(_price.TypedValue, DateTimeOffset.Now, _extremum.TypedValue, _extremumDate.TypedValue);
		}
	}

	public class FallbackTopic<T> : AbstractTopic<T>
	{
		private readonly AbstractTopic<T> _initialTopic;
		private readonly FqlTopic<T> _backupTopic;
		private State _state;

		public FallbackTopic(long topicId, AbstractTopic<T> initialTopic, FqlTopic<T> backupTopic) : base(topicId)
		{
			_initialTopic = initialTopic;
			_backupTopic = backupTopic;
			_state = State.Normal;
		}

		protected override void SubscribeImpl()
		{
			// Each new subscription starts again on the initial topic, even after an earlier
			// switch to the backup.
			_state = State.Normal;
			SubscribeSubtopic(_initialTopic);
		}

		protected override void UnsubscribeImpl()
		{
			// Releases whichever topic the state marks as active.
			UnsubscribeSubtopic(CurrentTopic());
		}

		private void OnSubtopicValueChanged(object sender, TopicValueChangedEventArgs args)
		{
			// The switch happens once per subscription. The notification that reveals missing data
			// does not set a value; the backup's own notifications do. After the switch, every
			// change just copies the active topic's value.
			if (_state == State.Normal && RtHelper.RealtimeDataMissing(args.Value))
			{
				_state = State.Backup;
				Log.Info(String.Format("Ticker {0} not found in DataFeed, falling back to FQL", _backupTopic.Ticker));
				UnsubscribeSubtopic(_initialTopic);
				SubscribeSubtopic(_backupTopic);
			}
			else
			{
				TypedValue = CurrentTopic().TypedValue;
			}
		}

		private void SubscribeSubtopic(ITopic subtopic)
		{
			subtopic.ValueChanged += OnSubtopicValueChanged;
			subtopic.Subscribe();
		}

		private void UnsubscribeSubtopic(ITopic subtopic)
		{
			subtopic.Unsubscribe();
			subtopic.ValueChanged -= OnSubtopicValueChanged;
		}

		private AbstractTopic<T> CurrentTopic()
		{
			return _state == State.Normal ? _initialTopic : _backupTopic;
		}

		/// <summary>
		/// Normal means the initial topic is active; Backup means the FQL topic is active.
		/// </summary>
		private enum State
		{
			Backup,
			Normal,
		}
	}
}
