/*
 * Holds the values that identify one chart period: the Period, start date, display and abbreviated
 * names, intra-day flag, enabled-state key name and default-enabled flag. All are set once by the
 * constructor into readonly fields, and five of them are exposed through getter-only properties.
 */
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// This class stores the information that uniquely identifies periods across different chart types.
    /// </summary>
    public class PeriodData
    {
        public Period Period
        {
            get { return this._period; }
        }

        /// <summary>
        /// Nullable; the constructor passes null through as given, so readers must handle three
        /// states.
        /// </summary>
        public bool? IsIntraDay
        {
            get { return this._isIntraDay; }
        }

        public string StartDate
        {
            get { return this._startDate; }
        }

        public string DisplayName
        {
            get { return this._displayName; } 
        }

        public string AbbreviatedName
        {
            get { return this._abbreviatedName; }
        }

        #region Constructors
        /// <summary>
        /// No argument is checked, so null strings are stored and returned unchanged.
        /// </summary>
        public PeriodData( Period period, string startDate, string displayName, string enabledStateKeyName, bool? isIntraDay, bool isDefaultEnabled, string abbreviatedName )
        {
            this._period = period;
            this._startDate = startDate;
            this._displayName = displayName;
            this._enabledStateKeyName = enabledStateKeyName;
            this._isDefaultEnabled = isDefaultEnabled;
            this._isIntraDay = isIntraDay;
            this._abbreviatedName = abbreviatedName;
        }
        #endregion // Constructors
        #region Private Members
        #region Immutable
        /// <summary>
        /// Readonly fields assigned only here in the constructor, so an instance cannot change
        /// after creation.
        /// </summary>
        readonly Period _period;
        readonly bool? _isIntraDay;
        readonly bool _isDefaultEnabled;
        readonly string _startDate;
        readonly string _displayName;
        readonly string _abbreviatedName;
        readonly string _enabledStateKeyName;
        #endregion // Immutable
        #endregion // Private Members
    }
}
