using System;

namespace BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions
{
    /// <summary>
    /// This class provides all the required extensions to double data type.
    /// </summary>
    public static class DoubleExtension
    {
        /// <summary>
        /// FDSabs(X) &lt; (1.0E-05)
        /// </summary>
        private const double AlvatecFudge = 0.00001;

        /// <summary>
        /// Compares whether the lhs is equal to rhs within the  AlvatecAlmostEqual  tolerance.
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if the lhs and rhs are within tolerance; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostEqual(this double lhs, double rhs)
        {
            // The default tolerance is absolute, not relative: 1e-5 applies the same way to 0.001
            // and to 1e9.
            return lhs.AlmostEqual(rhs, AlvatecFudge);
        }

        /// <summary>
        /// Compares whether the lhs is equal to rhs within the specified tolerance.
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <param name="tolerance">The tolerance.</param>
        /// <returns>
        ///   <c>true</c> if the lhs and rhs are more or less equal; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostEqual(this double lhs, double rhs, double tolerance)
        {
            // The exact check makes equal infinities match, since their difference is NaN.
            if (lhs == rhs) return true;

            // Any comparison involving NaN fails here, so NaN never equals anything in this
            // method.
            return Math.Abs(lhs - rhs) <= tolerance;
        }

        /// <summary>
        /// Compares whether the lhs is equal to rhs within the  AlvatecAlmostEqual  tolerance.     or both are NaN.
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if the lhs and rhs are within tolerance or both are NaN; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostEqualOrBothNaN(this double lhs, double rhs)
        {
            return lhs.AlmostEqualOrBothNaN(rhs, AlvatecFudge);
        }

        /// <summary>
        /// Compares whether the lhs is equal to rhs within the specified tolerance or whether they are both NaN.
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <param name="tolerance">The tolerance.</param>
        /// <returns>
        ///   <c>true</c> if the lhs and rhs are within tolerance or if both are NaN; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostEqualOrBothNaN(this double lhs, double rhs, double tolerance)
        {
            if (lhs == rhs) return true;

            // Both NaN count as equal only in this variant; one NaN against a number still fails
            // below.
            if(double.IsNaN(lhs) && double.IsNaN(rhs)) return true;

            return Math.Abs(lhs - rhs) <= tolerance;
        }

        /// <summary>
        /// Determines whether [is less than or equal to] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is less than or equal to] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostLessThanOrEqual(this double lhs, double rhs)
        {
            return lhs.AlmostLessThanOrEqual(rhs, AlvatecFudge);
        }

        /// <summary>
        /// Determines whether [is less than or equal to] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <param name="tolerance">The tolerance.</param>
        /// <returns>
        ///   <c>true</c> if [is less than or equal to] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostLessThanOrEqual(this double lhs, double rhs, double tolerance)
        {
            // lhs may exceed rhs by just under the tolerance: 1.000009 <= 1.0 holds with 1e-5.
            if (lhs <= rhs) return true;

            return lhs < (rhs + tolerance);
        }

        /// <summary>
        /// Determines whether [is less than] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is less than] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostLessThan(this double lhs, double rhs)
        {
            return lhs.AlmostLessThan(rhs, AlvatecFudge);
        }

        /// <summary>
        /// Determines whether [is less than] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <param name="tolerance">The tolerance.</param>
        /// <returns>
        ///   <c>true</c> if [is less than] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostLessThan(this double lhs, double rhs, double tolerance)
        {
            if (lhs < rhs) return true;

            // The strict test fires first; otherwise lhs must sit at least the tolerance below
            // rhs. Example: 0.99999 < 1.0 holds through the first check.
            return lhs <= (rhs - tolerance);
        }

        /// <summary>
        /// Determines whether [is greater than or equal to] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is greater than or equal to] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostGreaterThanOrEqual(this double lhs, double rhs)
        {
            return lhs.AlmostGreaterThanOrEqual(rhs, AlvatecFudge);
        }

        /// <summary>
        /// Determines whether [is greater than or equal to] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <param name="tolerance">The tolerance.</param>
        /// <returns>
        ///   <c>true</c> if [is greater than or equal to] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostGreaterThanOrEqual(this double lhs, double rhs, double tolerance)
        {
            if(lhs >= rhs) return true;

            // lhs may fall just short of rhs: 0.999991 >= 1.0 holds with 1e-5.
            return lhs > (rhs - tolerance);
        }

        /// <summary>
        /// Determines whether [is greater than] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is greater than] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostGreaterThan(this double lhs, double rhs)
        {
            return lhs.AlmostGreaterThan(rhs, AlvatecFudge);
        }

        /// <summary>
        /// Determines whether [is greater than] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <param name="tolerance">The tolerance.</param>
        /// <returns>
        ///   <c>true</c> if [is greater than] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostGreaterThan(this double lhs, double rhs, double tolerance)
        {
            if (lhs > rhs) return true;

            // When not strictly greater, lhs must reach rhs plus the tolerance, which can only
            // hold for a negative tolerance.
            return lhs >= (rhs + tolerance);
        }
    }
}
