namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class encapsulates the values to define an FQL request.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class FqlDefinition : IInitialSourceDefinition, IEquatable<IInitialSourceDefinition>, IEquatable<FqlDefinition>
    {
        /// <summary>
        /// Holds the fql formula associated with the definition.
        /// </summary>
        private readonly string _fqlFormula;

        /// <summary>
        /// Holds a value indicating whether the fql is formated using the timeZone format.
        /// </summary>
        private readonly bool _isTimeFormat;

        /// <summary>
        /// Holds the timeZone to be used for the formatting.
        /// </summary>
        private readonly TimeZoneInfo _timeZone;

        /// <summary>
        /// Holds the cache time range.
        /// </summary>
        private readonly TimeSpan _cacheTime;

        /// <summary>
        /// Gets the formula associated with this definition.
        /// </summary>
        public string FqlFormula
        {
            get { return _fqlFormula; }
        }

        /// <summary>
        /// Gets the time span, which is able to cache this definition.
        /// </summary>
        public TimeSpan CacheTime
        {
            get { return _cacheTime; }
        }

        /// <summary>
        /// Gets a value indicating whether this FQL definition should be interpretated as timed data.
        /// </summary>
        public bool IsTimeFormat
        {
            get { return _isTimeFormat; }
        }

        /// <summary>
        /// Gets a value indicating the timezone to which the data of this FQL should be formatted, if its time formatted.
        /// </summary>
        public TimeZoneInfo TimeZone
        {
            get { return _timeZone; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FqlDefinition"/> class.
        /// </summary>
        /// <param name="fqlFormula">The FQL formula the definition is containing.</param>
        /// <param name="cacheTime">The cached time range.</param>
        /// <param name="isTimeFormat">Indicating whether the fql should be formatted using timeZone format.</param>
        /// <param name="timezoneId">The TimeZone id to be used for the format.</param>
        public FqlDefinition(string fqlFormula, TimeSpan cacheTime, bool isTimeFormat = false, string timezoneId = "")
        {
            // The formula must not be empty, and timezoneId must be non-null; an empty id leaves
            // TimeZone null.
            Contract.Requires(!string.IsNullOrEmpty(fqlFormula));
            Contract.Requires(timezoneId != null);

            _fqlFormula = fqlFormula;
            _cacheTime = cacheTime;
            _isTimeFormat = isTimeFormat;

            if (!string.IsNullOrEmpty(timezoneId))
            {
                // An unknown zone id throws here, so an invalid configuration fails at
                // construction.
                _timeZone = TimeZoneInfo.FindSystemTimeZoneById(timezoneId);
            }
        }

        /// <summary>
        /// Creates a new instance of the <see cref="FqlDefinition"/> class enriched by the provided values.
        /// </summary>
        /// <param name="fqlFormula">The FQL formula.</param>
        /// <param name="cacheTime">The cache time range.</param>
        /// <param name="isTimeFormat">A value indicating whether the FQL should be time formatted.</param>
        /// <returns>The enriched instance of the <see cref="FqlDefinition"/> class.</returns>
        public FqlDefinition With(string fqlFormula = null, TimeSpan? cacheTime = null, bool? isTimeFormat = null)
        {
            // The zone id of this instance is passed on, so the copy keeps the time zone when
            // this instance has one.
            return new FqlDefinition(fqlFormula ?? FqlFormula, cacheTime ?? CacheTime, isTimeFormat ?? IsTimeFormat, _timeZone != null ? _timeZone.Id : "");
        }

        /// <summary>
        /// Gets the formula associated to this source definition.
        /// </summary>
        public string Formula
        {
            get { return FqlFormula; }
        }

        /// <summary>
        /// Creates a new instance of the <see cref="IInitialSourceDefinition"/> class enriched by the provided values.
        /// </summary>
        /// <param name="formula">The new formula to be used.</param>
        /// <returns>The new enriched instance of the <see cref="IInitialSourceDefinition"/> class.</returns>
        public IInitialSourceDefinition With(string formula)
        {
            // Promises the copy keeps the concrete type, so callers can rely on an FqlDefinition
            // staying one.
            Contract.Ensures(Contract.Result<IInitialSourceDefinition>().GetType() == this.GetType());

            return With(formula, null, null);
        }

        /// <summary>Determines if this object is equal to another object.</summary>
        /// <param name="obj">The object to compare this object to.</param>
        /// <returns>True, if the objects are equal, false otherwise.</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            return this.Equals(obj as FqlDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // A null time zone adds 0, so definitions without a zone hash alike when their other
            // fields match.
            return (((_fqlFormula.GetHashCode() * 17 ^ _cacheTime.GetHashCode() )* 17 ^ _isTimeFormat.GetHashCode()) * 17 ^ (_timeZone != null ? _timeZone.GetHashCode() : 0));
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(FqlDefinition other)
        {
 	        if (other == null)
            {
                return false;
            }

            // Time zones are compared by reference, so two separately found instances of the same
            // zone count as different.
            return
                _fqlFormula == other._fqlFormula &&
                _cacheTime == other._cacheTime &&
                _isTimeFormat == other._isTimeFormat &&
                ReferenceEquals(_timeZone, other._timeZone);
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(IInitialSourceDefinition other)
        {
            // Goes through object equality, so a PlainTextDefinition never equals an
            // FqlDefinition.
            return this.Equals((object)other);
        }

        /// <summary>Determines if two FqlDefinition are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(FqlDefinition lhs, FqlDefinition rhs)
        {
            // object.Equals covers null operands before the typed comparison runs.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two FqlDefinition are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(FqlDefinition lhs, FqlDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
