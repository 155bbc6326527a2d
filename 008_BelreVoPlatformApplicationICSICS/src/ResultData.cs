/*
 * Represents one immutable result value together with two flags, CreatedNewBin and IsOffHours, and
 * converts the value to a requested type through NaConvert on demand. The non-generic ResultData
 * stores the value as IComparable. ResultData<T> adds a typed Value and a per-type NaData. The
 * With methods build modified copies instead of changing the instance. Equality covers the value
 * and both flags and also requires the exact same runtime type.
 */
using System;
using System.Diagnostics;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    public class ResultData : IEquatable<ResultData>
    {
        #region Null Convenience

        /// <summary>
        /// Built with both flags false, so it equals only other non-generic results with the same
        /// NA value and both flags false.
        /// </summary>
        public static readonly ResultData NaData = new ResultData((string)NA.Val, false, false);

        #endregion

        public bool IsOffHours => _isOffHours;

        public bool CreatedNewBin => _createdNewBin;

        public IComparable Value { get { return _value; } }
        private readonly IComparable _value;
        private readonly bool _createdNewBin;
        private readonly bool _isOffHours;
        /// <summary>
        /// Caches the last conversion by target type, so asking for the same type again skips
        /// NaConvert. Access to this cache is synchronized through _cacheLock.
        /// </summary>
        private Type _lastTypeChecked;
        private object _lastValueReturned;
        private readonly object _cacheLock = new object();
        /// <summary>
        /// Only the most recent target type is cached: repeated calls for double convert once, but
        /// alternating double and string convert on every call. Because _value is readonly, a
        /// cached result never goes stale.
        /// </summary>
        public T ValueAs<T>()
        {
            var type = typeof(T);
            lock (_cacheLock)
            {
                if (type != _lastTypeChecked)
                {
                    _lastValueReturned = NaConvert.Convert<T>(_value);
                    _lastTypeChecked = type;
                }
                return (T)_lastValueReturned;
            }
        }

        protected ResultData(object value, bool createdNewBin, bool isOffHours)
        {
            // The cast throws InvalidCastException for a non-null value that does not implement
            // IComparable; a null value is stored as null.
            _value = (IComparable)value;
            _createdNewBin = createdNewBin;
            _isOffHours = isOffHours;
        }

        [Conditional("DEBUG")]
        private static void AssertValidType(object val)
        {
            if (!IsValidType(val))
            {
                throw new ArgumentException($"Attempted to create a ResultData with invalid type: {val.GetType().Name}");
            }
        }

        private static bool IsValidType(object datumPoint)
        {
            if (datumPoint is DateTime) return true;
            if (datumPoint is double) return true;
            if (datumPoint is float) return true;
            if (datumPoint is int) return true;
            if (datumPoint is long) return true;
            if (datumPoint is string) return true;
            if (datumPoint is NA) return true;
            return false;
        }

        public static ResultData Create(object value, bool createdNewBin = false, bool isOffHour = false)
        {
            return new ResultData(value, createdNewBin, isOffHour);
        }

        /// <summary>
        /// A null argument means "keep the current value," so With cannot clear the value to null.
        /// The result is always the non-generic type, even when called on a ResultData&lt;T&gt;.
        /// </summary>
        public ResultData With(object value = null, bool? createdNewBin = null, bool? isOffHour = null)
        {
            return new ResultData(value ?? Value, createdNewBin ?? CreatedNewBin, isOffHour ?? IsOffHours);
        }

        public ResultData<T> WithType<T>(T? value = null, bool? createdNewBin = null, bool? isOffHour = null)
            where T : struct
        {
            // When no value is given, the current value is converted through ValueAs<T> and so
            // goes through its cache.
            return ResultData<T>.Create(value ?? ValueAs<T>(), createdNewBin ?? CreatedNewBin, isOffHour ?? IsOffHours);
        }
        
        #region Equality Comparisons

        public static bool operator ==(ResultData lhs, ResultData rhs)
        {
            // The static object.Equals returns true for two nulls, false for one null, and
            // otherwise calls the virtual Equals(object), which applies the type check.
            return Equals(lhs, rhs);
        }

        public static bool operator !=(ResultData lhs, ResultData rhs)
        {
            return !(lhs == rhs);
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Requires the exact runtime type, so a ResultData and a ResultData<double> holding
            // the same value and flags are not equal.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((ResultData)obj);
        }

        public bool Equals(ResultData other)
        {
            // This goes through operator ==, which ends in object.Equals(other, null) and does not
            // recurse back into this method.
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            return Equals(_value, other._value) && _createdNewBin.Equals(other._createdNewBin) && _isOffHours.Equals(other._isOffHours);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Uses the same three fields as Equals, so equal results always give equal hash
                // codes.
                var hashCode = _value != null ? _value.GetHashCode() : 0;
                hashCode = (hashCode * 397) ^ _createdNewBin.GetHashCode();
                hashCode = (hashCode * 397) ^ _isOffHours.GetHashCode();
                return hashCode;
            }
        }

        #endregion
    }

    public class ResultData<T> : ResultData
    {
        /// <summary>
        /// Casts the stored object back to T; a null value cast to a non-nullable value type
        /// throws.
        /// </summary>
        public new T Value { get { return (T)base.Value; } }

        public static ResultData<T> Create(T value, bool createdNewBin = false, bool isOffHour = false)
        {
            return new ResultData<T>(value, createdNewBin, isOffHour);
        }

        public ResultData<T> With(T value, bool? createdNewBin = null, bool? isOffHour = null)
        {
            return new ResultData<T>(value, createdNewBin ?? CreatedNewBin, isOffHour ?? IsOffHours);
        }

        /// <summary>
        /// Copies the current typed value and changes only the flags that are given.
        /// </summary>
        public ResultData<T> With(bool? createdNewBin = null, bool? isOffHour = null)
        {
            return new ResultData<T>(Value, createdNewBin ?? CreatedNewBin, isOffHour ?? IsOffHours);
        }

        private ResultData(T value, bool createdNewBin = false, bool isOffHours = false)
            : base(value, createdNewBin, isOffHours)
        {
        }

        /// <summary>
        /// A static field of a generic class, so each closed type such as ResultData&lt;double&gt;
        /// gets its own NA instance, built from NA.NAFromT&lt;T&gt;.
        /// </summary>
        public static readonly ResultData<T> NaData = new ResultData<T>(NA.NAFromT<T>());
    }
}
