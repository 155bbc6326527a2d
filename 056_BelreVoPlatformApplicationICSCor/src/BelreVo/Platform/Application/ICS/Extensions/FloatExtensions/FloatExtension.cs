using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;

namespace BelreVo.Platform.Application.ICS.Extensions.FloatExtensions
{
    /// <summary>
    /// This class provides all the required extensions to float data type.
    /// </summary>
    public static class FloatExtension
    {
        /// <summary>
        /// Compares whether the lhs is equal to rhs within the AlvatecAlmostEqual tolerance.
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>A bool which is true if the lhs and rhs are within tolerance.</returns>
        public static bool AlmostEqual(this float lhs, float rhs)
        {
          // Widening float to double is exact, but the float's own rounding error stays, so 0.1f
          // differs from 0.1 by about 1.5e-9, well inside the 1e-5 tolerance.
          return ((double) lhs).AlmostEqual(rhs);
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
        public static bool AlmostEqual(this float lhs, float rhs, float tolerance)
        {
            // The tolerance is widened along with the operands, so the comparison runs in double
            // precision.
            return ((double)lhs).AlmostEqual(rhs, tolerance);
        }

        /// <summary>
        /// Determines whether [is less than or equal to] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is less than or equal to] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostLessThanOrEqual(this float lhs, float rhs)
        {
            // Uses the default 1e-5 tolerance from DoubleExtension.
            return ((double)lhs).AlmostLessThanOrEqual(rhs);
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
        public static bool AlmostLessThanOrEqual(this float lhs, float rhs, float tolerance)
        {
            // The float tolerance becomes a double with any float rounding it carries.
            return ((double)lhs).AlmostLessThanOrEqual(rhs, tolerance);
        }

        /// <summary>
        /// Determines whether [is less than] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is less than] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostLessThan(this float lhs, float rhs)
        {
            // "Less than" here requires lhs to be at least the tolerance below rhs unless it is
            // strictly less.
            return ((double)lhs).AlmostLessThan(rhs);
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
        public static bool AlmostLessThan(this float lhs, float rhs, float tolerance)
        {
            // Same rule as the double overload, with the float tolerance widened to double.
            return ((double)lhs).AlmostLessThan(rhs, tolerance);
        }

        /// <summary>
        /// Determines whether [is greater than or equal to] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is greater than or equal to] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostGreaterThanOrEqual(this float lhs, float rhs)
        {
            // Uses the default 1e-5 tolerance from DoubleExtension.
            return ((double)lhs).AlmostGreaterThanOrEqual(rhs);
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
        public static bool AlmostGreaterThanOrEqual(this float lhs, float rhs, float tolerance)
        {
            // The float tolerance becomes a double with any float rounding it carries.
            return ((double)lhs).AlmostGreaterThanOrEqual(rhs, tolerance);
        }

        /// <summary>
        /// Determines whether [is greater than] [the specified RHS].
        /// </summary>
        /// <param name="lhs">The left hand side value.</param>
        /// <param name="rhs">The right hand side value.</param>
        /// <returns>
        ///   <c>true</c> if [is greater than] [the specified RHS]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AlmostGreaterThan(this float lhs, float rhs)
        {
            // Uses the default 1e-5 tolerance from DoubleExtension.
            return ((double)lhs).AlmostGreaterThan(rhs);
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
        public static bool AlmostGreaterThan(this float lhs, float rhs, float tolerance)
        {
            // Same rule as the double overload, with the float tolerance widened to double.
            return ((double)lhs).AlmostGreaterThan(rhs, tolerance);
        }
    }
}
