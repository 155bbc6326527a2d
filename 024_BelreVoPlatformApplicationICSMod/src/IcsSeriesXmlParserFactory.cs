using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// A helper class for getting IcsSeriesXmlParser objects. Provides caching for
	/// one instance of IcsSeriesXmlParser, because the object construction time
	/// is very high and leads to a noticeable performance hit in Sketch Mode. Meant
	/// to be used for one chart at a time; if the chart changes, use a force reparse
	/// to make sure to flush the cached parser. Or consider calling the Factory Reset.
	/// This class uses singleton behavior, but different Series can be assigned to
	/// it to be parsed.
	/// </summary>
	public class IcsSeriesXmlParserFactory
	{
		// This object caches the prior parser. This is multi-thread safe.
		static int _priorStateId = -1;
		// when an actual state can't be provided, there is still the desire to pre-parse an XML
		// to avoid a full parse when the state will be used
		private static readonly State _nullState = new State();

		/// <summary>
		/// Holds the one parser reused while requests keep the same state id; replaced whenever the
		/// id changes or a reparse is forced.
		/// </summary>
		private static IcsSeriesXmlParser _priorParser = null;
		/// <summary>
		/// Parser built against the shared empty state; kept separate from the state-keyed cache,
		/// so filling it never evicts the prior parser.
		/// </summary>
		private static IcsSeriesXmlParser _nullParser = null;
		private static readonly object _parserFactoryLock = new object();

		/// <summary>
		/// Gets the ics series xml parser.
		/// </summary>
		/// <param name="xml">The xml.</param>
		/// <param name="state">The state.</param>
		/// <param name="forceReparse">Pass true to always reparse.</param>
		/// <returns></returns>
		public static IcsSeriesXmlParser GetIcsSeriesXmlParser(string xml, State state, bool forceReparse = false)
		{
			Contract.Requires(xml != null);
			Contract.Requires(state != null);

			IcsSeriesXmlParser parser;

			// Cache a recently constructed parser. If another object comes in with
			// the state id within this timeframe, then it can use the cached info
			// instead of doing a full parse.
			lock (_parserFactoryLock)
			{
				// The cache keys on state id alone, so a different xml arriving with the same id
				// gets the old parser unless forceReparse is true.
				if (_priorStateId != state.GetStateId() || forceReparse)
				{
					// Id and parser are set together under the lock so readers never see one
					// updated without the other.
					_priorStateId = state.GetStateId();
					_priorParser = new IcsSeriesXmlParser(xml, state);
				}
				parser = _priorParser;
			}

			return parser;
		}

		/// <summary>
		/// to avoid a full parse when the state will be used this version without a state
		/// set will create a series parser that can be used with a state
		/// </summary>
		/// <param name="xml"></param>
		/// <param name="forceReparse"></param>
		public static void PreParseIcsSeriesXmlParserWithNullState(string xml, bool forceReparse = false)
		{
			Contract.Requires(xml != null);

			// Cache a recently constructed parser. If another object comes in with
			// the state id within this timeframe, then it can use the cached info
			// instead of doing a full parse.
			lock (_parserFactoryLock)
			{
				// Built only once; later calls with other xml are ignored unless forceReparse is
				// set.
				if (_nullParser == null || forceReparse)
				{
					_nullParser = new IcsSeriesXmlParser(xml, _nullState);
				}
			}
		}
	}
}
