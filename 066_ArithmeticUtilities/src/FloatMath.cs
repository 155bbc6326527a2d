/*
 * Decides whether two floats or doubles are close by reading their bits as integers and counting
 * representable steps between them, allowing 1000 by default.
 */
using System;

namespace ArithmeticUtilities
{
    public class FloatMath
    {
        public static bool Compare(float expected, float actual) => Compare(expected, actual, 1000);

        public static bool Compare(double expected, double actual) => Compare(expected, actual, 1000);

        public static bool Compare(float expected, float actual, int maxDelta)
        {
            int intA = BitConverter.ToInt32(BitConverter.GetBytes(expected), 0);
            // Negative values have the sign bit set, so subtracting from MinValue mirrors them
            // below zero; integer order then follows numeric order, and -0.0f maps to 0 like
            // +0.0f.
            if (intA < 0) intA = int.MinValue - intA;

            int intB = BitConverter.ToInt32(BitConverter.GetBytes(actual), 0);
            if (intB < 0) intB = int.MinValue - intB;

            // The gap counts representable floats between the values; 1.0f and the next float up
            // differ by 1.
            return Math.Abs(intA - intB) <= maxDelta;
        }

        public static bool Compare(double expected, double actual, long maxDelta)
        {
            long intA = BitConverter.ToInt64(BitConverter.GetBytes(expected), 0);
            if (intA < 0) intA = long.MinValue - intA;

            long intB = BitConverter.ToInt64(BitConverter.GetBytes(actual), 0);
            if (intB < 0) intB = long.MinValue - intB;

            return Math.Abs(intA - intB) <= maxDelta;
        }
    }
}
