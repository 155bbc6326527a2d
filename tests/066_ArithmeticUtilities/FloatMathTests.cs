/*
 * Tests FloatMath.Compare, which compares by distance in units in the last place (ulps). The
 * optional third argument sets how many ulps apart two values may be. Signed zeros count as equal,
 * and the distance is counted straight across zero, for both double and float.
 */
using ArithmeticUtilities;
using Xunit;

namespace ArithmeticUtilities.Tests
{
    public class FloatMathTests
    {
        [Fact]
        public void Compare_AcceptsValuesWithinUlpsAndRejectsFarOnes()
        {
            Assert.True(FloatMath.Compare(0.1 + 0.2, 0.3));
            Assert.False(FloatMath.Compare(1.0, 1.0001));
            Assert.True(FloatMath.Compare(1.0f, 1.0f + 1e-7f));
            Assert.False(FloatMath.Compare(1.0f, 1.001f));
        }

        [Fact]
        public void Compare_TreatsSignedZerosAsEqualAndKeepsOrderAcrossZero()
        {
            Assert.True(FloatMath.Compare(-0.0, 0.0, 0));
            Assert.True(FloatMath.Compare(-0.0f, 0.0f, 0));
            Assert.False(FloatMath.Compare(-1e-300, 1e-300, 0));
            // float.Epsilon and -float.Epsilon are one step each from zero, so they are 2 ulps
            // apart: a limit of 2 accepts them and a limit of 1 does not.
            Assert.True(FloatMath.Compare(float.Epsilon, -float.Epsilon, 2));
            Assert.False(FloatMath.Compare(float.Epsilon, -float.Epsilon, 1));
        }
    }
}
