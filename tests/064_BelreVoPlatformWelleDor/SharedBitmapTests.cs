using System;
using System.Reflection;
using Xunit;

namespace BelreVo.Platform.WelleDor.Tests
{
    /// <summary>
    /// The chart control and its windowless host are WPF and GDI, which do not run here; this is the
    /// size of the memory section that the host's shared bitmap allocates for the chart to draw in
    /// (SafeHBitmap is internal to the control, so it is reached by name).
    /// </summary>
    public class SharedBitmapTests
    {
        private static uint Call(string method, params object[] args)
        {
            var bitmap = Assembly.Load("BelreVo.Platform.WelleDor").GetType("BelreVo.Platform.WelleDor.SafeHBitmap", true);
            try
            {
                return (uint)bitmap.GetMethod(method, BindingFlags.Public | BindingFlags.Static).Invoke(null, args);
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }

        [Fact]
        public void RowsArePaddedToWholeDwords_AndTheSectionHoldsEveryRow()
        {
            Assert.Equal(16u, Call("GetStride", 5, (short)24));
            Assert.Equal(20u, Call("GetStride", 5, (short)32));
            Assert.Equal(400u * 50u, Call("GetSize", 100, 50, (short)32));
            Assert.Equal(16u * 3u, Call("GetSize", 5, 3, (short)24));
            Assert.Throws<ArgumentOutOfRangeException>(() => Call("GetSize", 5, -1, (short)32));
        }
    }
}
