using System.Diagnostics.Contracts;
using AxisPosition = BelreVo.Interop.ZendeNia.AxisPosition;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public static class YAxisPositionExtensions
    {
        /// <summary>
        /// Mapping to the interop enum; any value outside the five cases returns null.
        /// </summary>
        public static AxisPosition? ToFdsChartPosition(this YAxisPosition @this)
        {
            switch (@this)
            {
                case YAxisPosition.Right: return AxisPosition.PositionRight;
                case YAxisPosition.Left: return AxisPosition.PositionLeft;
                case YAxisPosition.Baseline: return AxisPosition.AtBaseline;
                case YAxisPosition.Both: return AxisPosition.PositionBoth;
                case YAxisPosition.Hidden: return AxisPosition.PositionInvisible;
            }

            return null;
        }

        /// <summary>
        /// Inverse mapping; unknown interop positions return null.
        /// </summary>
        public static YAxisPosition? ToYAxisPosition(this AxisPosition @this)
        {
            switch (@this)
            {
                case AxisPosition.PositionRight: return YAxisPosition.Right;
                case AxisPosition.PositionLeft: return YAxisPosition.Left;
                case AxisPosition.AtBaseline: return YAxisPosition.Baseline;
                case AxisPosition.PositionBoth: return YAxisPosition.Both;
                case AxisPosition.PositionInvisible: return YAxisPosition.Hidden;
            }

            return null;
        }
    }
}
