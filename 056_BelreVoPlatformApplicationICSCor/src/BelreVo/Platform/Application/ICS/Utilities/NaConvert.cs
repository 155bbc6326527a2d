using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Utilities
{
    /// <summary>
    ///     Class that has methods to convert NA values into specific types
    /// </summary>
    public static class NaConvert
    {
        private static readonly Type StringType = typeof(string);
        private static readonly Type IntType = typeof(int);
        private static readonly Type LongType = typeof(long);
        private static readonly Type FloatType = typeof(float);
        private static readonly Type DoubleType = typeof(double);
        private static readonly Type DateTimeType = typeof(DateTime);

        /// <summary>
        ///     NA Safe conversion from  <paramref name="src" />
        /// </summary>
        /// <typeparam name="T">The type to convert to.</typeparam>
        /// <param name="src">The source to convert.</param>
        /// <returns>The converted source</returns>
        public static T Convert<T>(this object src)
        {
            return Convert<T>(src, CultureInfo.InvariantCulture);
        }

        /// <summary>
        ///     NA Safe conversion from <paramref name="src" /> to type <typeparamref name="T" />
        /// </summary>
        /// <typeparam name="T">The type to convert to.</typeparam>
        /// <param name="src">The source to convert.</param>
        /// <param name="format">The format to target</param>
        /// <returns>The converted source</returns>
        public static T Convert<T>(object src, IFormatProvider format)
        {
            var type = typeof(T);

            return (T) ChangeType(src, type, format);
        }

        /// <summary>
        ///     NA Safe conversion from <paramref name="src" /> to type <paramref name="targetType" />. 
        /// </summary>
        /// <param name="src">The source to convert</param>
        /// <param name="targetType">The type to conver to</param>
        /// <returns>The converted value or NA</returns>
        public static object ChangeType(object src, Type targetType)
        {
            return ChangeType(src, targetType, CultureInfo.InvariantCulture);
        }

        /// <summary>
        ///     NA Safe conversion from <paramref name="src" /> to type <paramref name="targetType" />. 
        /// </summary>
        /// <param name="src">The source to convert.</param>
        /// <param name="targetType">The type to convert to.</param>
        /// <param name="format">The format to target</param>
        /// <returns>The converted value or NA.</returns>
        public static object ChangeType(object src, Type targetType, IFormatProvider format)
        {
            // Callers must pass a format provider; the overloads without one supply
            // InvariantCulture.
            Contract.Requires(format != null);
            object result;
            // Only these six target types are supported; the order of checks does not affect the
            // result, since the types are distinct.
            if (targetType == DoubleType)
                result = ToDouble(src, format);
            else if (targetType == DateTimeType)
                result = ToDateTime(src, format);
            else if (targetType == StringType)
                result = ToString(src, format);
            else if (targetType == LongType)
                result = ToLong(src, format);
            else if (targetType == IntType)
                result = ToInt(src, format);
            else if (targetType == FloatType)
                result = ToFloat(src, format);
            else
                throw new InvalidCastException(targetType + " is not a supported NA type");
            return result;
        }

        //http://msdn.microsoft.com/en-us/library/6f0d726x.aspx
        //attempt to convert with convert method. If it fails, try cast to double first.
        /// <summary>
        ///     NA safe convert to int
        /// </summary>
        private static int ToInt(object source, IFormatProvider format)
        {
            // Null and unparsable input turn into the int sentinel rather than throwing.
            if (source == null) return NA.Val;

            var convert = true;
            int result = NA.Val;
            var strValue = source as string;
            if (strValue != null)
            {
                // NumberStyles.Any accepts thousands separators, currency symbols and exponents
                // under the given culture.
                if (int.TryParse(strValue, NumberStyles.Any, format, out result))
                    convert = false;
                else
                {
                    // A string int.Parse rejects, such as "1.5e3", is retried through double, so
                    // "1500" and "1.5e3" give the same result.
                    var dblValue = ToDouble(source, format);
                    if (NA.Val == dblValue) return NA.Val;
                    source = dblValue;
                }
            }

            //try convert if we didn't already succeed with the out arg in the TryParse
            if (convert)
            {
                try
                {
                    // Convert.ToInt32 rounds a double half to even and throws on overflow; the
                    // throw becomes NA.
                    result = System.Convert.ToInt32(source, format);
                }
                catch (Exception)
                {
                    return NA.Val;
                }
            }
            // A converted value within the NA range is normalized to the exact sentinel.
            if (NA.Val == result) return NA.Val;
            return result;
        }


        /// <summary>
        ///     NA safe convert to long
        /// </summary>
        private static long ToLong(object source, IFormatProvider format)
        {
            if (source == null) return NA.Val;

            // An incoming value already NA under its own type's rule stays NA, so it is never
            // converted into a real long.
            if (NA.Val == source) return NA.Val;

            var convert = true;
            long result = NA.Val;
            var strValue = source as string;
            if (strValue != null)
            {
                if (long.TryParse(strValue, NumberStyles.Any, format, out result))
                    convert = false;
                else
                {
                    // Mirrors ToInt: a non-integer string goes through double before
                    // Convert.ToInt64 rounds it.
                    var dblValue = ToDouble(source, format);
                    if (NA.Val == dblValue) return NA.Val;
                    source = dblValue;
                }
            }

            //try convert if we didn't already succeed with the out arg in the TryParse
            if (convert)
            {
                try
                {
                    result = System.Convert.ToInt64(source, format);
                }
                catch (Exception)
                {
                    return NA.Val;
                }
            }
            if (NA.Val == result) return NA.Val;
            return result;
        }


        /// <summary>
        ///     NA safe convert to float
        /// </summary>
        private static float ToFloat(object source, IFormatProvider format)
        {
            if (source == null) return NA.Val;

            if (NA.Val == source) return NA.Val;

            float result;
            var strValue = source as string;
            if (strValue != null)
            {
                // A float string that fails to parse is NA with no further fallback.
                if (!float.TryParse(strValue, NumberStyles.Any, format, out result))
                    return NA.Val;
            }
            else
            {
                try
                {
                    result = System.Convert.ToSingle(source, format);
                }
                catch (Exception)
                {
                    return NA.Val;
                }
            }
            // Very large negative results, infinity and NaN all collapse to the single float
            // sentinel.
            if (NA.Val == result) return NA.Val;
            return result;
        }


        /// <summary>
        ///     NA safe convert to double
        /// </summary>
        private static double ToDouble(object source, IFormatProvider format)
        {
            if (source == null) return NA.Val;

            if (NA.Val == source) return NA.Val;

            double result;
            var strValue = source as string;
            if (strValue != null)
            {
                if (!double.TryParse(strValue, NumberStyles.Any, format, out result))
                    return NA.Val;
            }
            else
            {
                try
                {
                    result = System.Convert.ToDouble(source, format);
                }
                catch (Exception)
                {
                    return NA.Val;
                }
            }
            // Results at or below -1e+20, NaN and positive infinity are normalized to the double
            // sentinel.
            if (NA.Val == result) return NA.Val;
            return result;
        }


        /// <summary>
        ///     NA safe convert to strings.
        /// </summary>
        private static string ToString(object source, IFormatProvider format)
        {
            if (source == null) return NA.Val;

            if (NA.Val == source) return NA.Val;

            // Each numeric source is first passed through its own NA rule, so a near-sentinel
            // number becomes "@NA" rather than digits.
            if (source is int)
            {
                var tmp = ToInt(source, format);
                if (NA.Val == tmp) return NA.Val;
                return tmp.ToString(format);
            }
            if (source is long)
            {
                long tmp = ToLong(source, format);
                if (NA.Val == tmp) return NA.Val;
                return tmp.ToString(format);
            }
            if (source is float)
            {
                var tmp = ToFloat(source, format);
                if (NA.Val == tmp) return NA.Val;
                return tmp.ToString(format);
            }
            if (source is double)
            {
                var tmp = ToDouble(source, format);
                if (NA.Val == tmp) return NA.Val;
                return tmp.ToString(format);
            }
            if (source is string)
            {
                var tmp = source as string;
                // An empty string is NA; whitespace-only strings are returned unchanged.
                if (string.Empty == tmp) return NA.Val;
                return tmp;
            }
            // Any other source type, such as decimal or DateTime, becomes NA instead of being
            // formatted.
            return NA.Val;
        }


        /// <summary>
        ///     NA safe convert to DateTime
        /// </summary>
        private static DateTime ToDateTime(object source, IFormatProvider format)
        {
            if (source == null) return NA.Val;

            // Only an exact DateTime passes; strings and other types are not parsed and become NA.
            if(source.GetType() != DateTimeType) return NA.Val;

            return (DateTime)source;
        }
    }
}
