/*
 * Defines one NA marker that stands for a missing value of type int, long, float, double, string
 * or DateTime. Each of these types has a stored sentinel, which the implicit conversions hand out,
 * and a test threshold, which the equality operators check against. Because of the threshold,
 * values near the sentinel also count as NA. Typed == and != overloads compare a raw value with
 * NA.Val, and Equals(object) unboxes by runtime type and routes back into those overloads, so
 * boxed and unboxed values are tested the same way. NAFromT and NAFromType produce the sentinel
 * for a requested type.
 */
using System;
using System.Runtime.CompilerServices;

namespace BelreVo.Platform.Application.ICS.Utilities
{
    /// <summary>
    ///     Class to store NA value.
    /// </summary>
    public class NA : IEquatable<NA>, IComparable
    {
        /// <summary>
        /// Any int at or below TestValue counts as NA, so both int.MinValue and int.MinValue + 1
        /// test as NA.
        /// </summary>
        private static NaValue<int> _intNaValue = new NaValue<int>
        {
            ValueType = typeof(int),
            Value = int.MinValue,
            TestValue = int.MinValue + 1
        };

        private static NaValue<long> _longNaValue = new NaValue<long>
        {
            ValueType = typeof(long),
            Value = long.MinValue,
            TestValue = long.MinValue + 1
        };

        /// <summary>
        /// Floats at or below -1e20 test as NA, so -5e21f counts even though the handed-out
        /// sentinel is -1e22f. The double entry below uses the same two numbers.
        /// </summary>
        private static NaValue<float> _floatNaValue = new NaValue<float>
        {
            ValueType = typeof(float),
            Value = -1e+22f,
            TestValue = -1e+20f
        };

        private static NaValue<double> _doubleNaValue = new NaValue<double>
        {
            ValueType = typeof(double),
            Value = -1e+22,
            TestValue = -1e+20
        };

        private static NaValue<string> _stringNaValue = new NaValue<string>
        {
            ValueType = typeof(string),
            Value = "@NA",
            TestValue = "@NA"
        };

        /// <summary>
        /// The sentinel is one millisecond after DateTime.MinValue, tagged Utc. DateTime equality
        /// compares ticks only, so a Local or Unspecified value with the same ticks also tests as
        /// NA.
        /// </summary>
        private static NaValue<DateTime> _dateTimeNaValue = new NaValue<DateTime>
        {
            ValueType = typeof(DateTime),
            Value = DateTime.SpecifyKind(DateTime.MinValue + TimeSpan.FromMilliseconds(1), DateTimeKind.Utc),
            TestValue = DateTime.SpecifyKind(DateTime.MinValue + TimeSpan.FromMilliseconds(1), DateTimeKind.Utc)
        };

        /// <summary>NA value stub for the class</summary>
        public static readonly NA Val = new NA();

        
        /// <summary>
        /// Any non-null NA instance equals any other NA instance, which is why GetHashCode can
        /// return a constant.
        /// </summary>
        public bool Equals(NA rhs)
        {
            return !ReferenceEquals(rhs, null);
        }

        /// <summary>
        /// Dispatches on the runtime type, unboxes, and uses the matching typed == overload, so a
        /// boxed double -3e20 gives true. Types not listed fall back to the NA check, so a boxed
        /// decimal gives false.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null) return false;

            var objType = obj.GetType();

            if (_doubleNaValue.ValueType == objType)
                return (double) obj == Val;
            if (_dateTimeNaValue.ValueType == objType)
                return (DateTime) obj == Val;
            if (_stringNaValue.ValueType == objType)
                return (string) obj == Val;
            if (_intNaValue.ValueType == objType)
                return (int) obj == Val;
            if (_longNaValue.ValueType == objType)
                return (long) obj == Val;
            if (_floatNaValue.ValueType == objType)
                return (float) obj == Val;
            return Equals(obj as NA);
        }

        /// <summary>
        /// These object overloads are picked only when the other operand's static type has no typed
        /// overload. They forward to Equals(object).
        /// </summary>
        public static bool operator ==(object lhs, NA rhs)
        {
            return rhs.Equals(lhs);
        }

        public static bool operator !=(object lhs, NA rhs)
        {
            return !rhs.Equals(lhs);
        }

        public static bool operator ==(NA lhs, object rhs)
        {
            return lhs.Equals(rhs);
        }

        public static bool operator !=(NA lhs, object rhs)
        {
            return !lhs.Equals(rhs);
        }

        /// <summary>
        /// Returns the stored sentinel, not the threshold. Any type outside the six supported ones
        /// throws.
        /// </summary>
        public static T NAFromT<T>()
        {
            var type = typeof(T);

            if (type == typeof(int)) return (T)(object)_intNaValue.Value;
            if (type == typeof(double)) return (T)(object)_doubleNaValue.Value;
            if (type == typeof(long)) return (T)(object)_longNaValue.Value;
            if (type == typeof(float)) return (T)(object)_floatNaValue.Value;
            if (type == typeof(string)) return (T)(object)_stringNaValue.Value;
            if (type == typeof(DateTime)) return (T)(object)_dateTimeNaValue.Value;

            throw new NotSupportedException("NA value for this type has not been defined");
        }

        /// <summary>
        ///     Factory for getting NA from type
        /// </summary>
        public static object NAFromType(Type type)
        {
            // Feeds the double sentinel -1e22 through NaConvert, and each supported target comes
            // back as its own NA. For long, float, string and DateTime the source is caught by NA
            // checks or a type check. For int, Convert.ToInt32 overflows and falls back to NA.
            // Unsupported types throw InvalidCastException from ChangeType.
            return NaConvert.ChangeType((double)Val, type);
        }

        /// <summary>
        ///     Conversion of NA to integer will return the NA value.
        /// </summary>
        public static implicit operator int(NA na)
        {
            return _intNaValue.Value;
        }

        public static bool operator ==(int lhs, NA rhs)
        {
            // Uses <= rather than == so that both reserved low values count as NA.
            return lhs <= _intNaValue.TestValue;
        }

        public static bool operator !=(int lhs, NA rhs)
        {
            return !(lhs == rhs);
        }

        public static bool operator ==(NA lhs, int rhs)
        {
            return rhs == lhs;
        }

        public static bool operator !=(NA lhs, int rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        ///     Conversion of NA to long will return the NA value.
        /// </summary>
        public static implicit operator long(NA na)
        {
            return _longNaValue.Value;
        }

        public static bool operator ==(long lhs, NA rhs)
        {
            return lhs <= _longNaValue.TestValue;
        }

        public static bool operator !=(long lhs, NA rhs)
        {
            return !(lhs == rhs);
        }

        public static bool operator ==(NA lhs, long rhs)
        {
            return rhs == lhs;
        }

        public static bool operator !=(NA lhs, long rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        ///     Conversion of NA to Float will return the NA value.
        /// </summary>
        public static implicit operator float(NA na)
        {
            return _floatNaValue.Value;
        }

        public static bool operator ==(float lhs, NA rhs)
        {
            // Positive infinity, negative infinity and NaN all count as NA, in addition to values
            // at or below -1e20.
            if (float.IsInfinity(lhs) || float.IsNaN(lhs)) return true;

            return lhs <= _floatNaValue.TestValue;
        }

        public static bool operator !=(float lhs, NA rhs)
        {
            return !(lhs == rhs);
        }

        public static bool operator ==(NA lhs, float rhs)
        {
            return rhs == lhs;
        }

        public static bool operator !=(NA lhs, float rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        ///     Conversion of NA to Double will return the NA value.
        /// </summary>
        public static implicit operator double(NA na)
        {
            return _doubleNaValue.Value;
        }

        public static bool operator ==(double lhs, NA rhs)
        {
            // Written as !(lhs > TestValue) so that NaN, for which every comparison is false,
            // counts as NA, as do negative infinity and anything <= -1e20. Positive infinity is
            // added explicitly. For example, -1e20 is NA but -9.9e19 is not.
            return !(lhs > _doubleNaValue.TestValue)
                || double.IsPositiveInfinity(lhs);
        }

        public static bool operator !=(double lhs, NA rhs)
        {
            return !(lhs == rhs);
        }

        public static bool operator ==(NA lhs, double rhs)
        {
            return rhs == lhs;
        }

        public static bool operator !=(NA lhs, double rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        ///     Conversion of NA to string will return the NA value.
        /// </summary>
        public static implicit operator string(NA na)
        {
            return _stringNaValue.Value;
        }

        public static bool operator ==(string lhs, NA rhs)
        {
            // Uses ordinal string equality, so null and "@na" are not NA.
            return lhs == _stringNaValue.Value;
        }

        public static bool operator !=(string lhs, NA rhs)
        {
            return !(lhs == rhs);
        }

        public static bool operator ==(NA lhs, string rhs)
        {
            return rhs == lhs;
        }

        public static bool operator !=(NA lhs, string rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        ///     Conversion of NA to DateTime will return the NA value.
        /// </summary>
        public static implicit operator DateTime(NA na)
        {
            return _dateTimeNaValue.Value;
        }

        public static bool operator ==(DateTime lhs, NA rhs)
        {
            // TestValue equals Value here, so only the exact tick count matches.
            return lhs == _dateTimeNaValue.TestValue;
        }

        public static bool operator !=(DateTime lhs, NA rhs)
        {
            return !(lhs == rhs);
        }

        public static bool operator ==(NA lhs, DateTime rhs)
        {
            return rhs == lhs;
        }

        public static bool operator !=(NA lhs, DateTime rhs)
        {
            return !(lhs == rhs);
        }


        public override int GetHashCode()
        {
            return 0;
        }

        public int CompareTo(object obj)
        {
            // Returns 0 when obj is NA-like, 1 for null and -1 otherwise. So NA orders below any
            // non-null, non-NA value but above null.
            if (Val.Equals(obj)) return 0;

            if (obj == null) return 1;

            return -1;
        }


        /// <summary>
        /// Holds the per-type sentinel and threshold. ValueType is matched against obj.GetType() in
        /// Equals.
        /// </summary>
        private struct NaValue<T>
        {
            /// <summary>Type of the class to store NA value</summary>
            public Type ValueType{ get; set; }

            /// <summary>NA value for the class</summary>
            public T Value{ get; set; }

            /// <summary>NA test value for the class</summary>
            public T TestValue{ get; set; }
        }
    }
}
