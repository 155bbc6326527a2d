/*
 * Converts between the application's YAxisPosition and the interop AxisPosition in both
 * directions, pairing five values one to one. Any other value yields null rather than an
 * exception; PrimaryYAxisFeature.Upgrade relies on this to reject unknown integers read from
 * legacy attributes.
 */
using System.Diagnostics.Contracts;
using AxisPosition = BelreVo.Interop.WelleDor.AxisPosition;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public static class YAxisPositionExtensions
    {
        public static AxisPosition? ToFdsChartPosition(this YAxisPosition @this)
        {
            switch (@this)
            {
                case YAxisPosition.Right: return AxisPosition.FC_AXIS_ALTERNATE;
                case YAxisPosition.Left: return AxisPosition.FC_AXIS_NORMAL;
                case YAxisPosition.Baseline: return AxisPosition.FC_AXIS_MIDDLE;
                case YAxisPosition.Both: return AxisPosition.FC_AXIS_BOTH;
                case YAxisPosition.Hidden: return AxisPosition.FC_AXIS_HIDDEN;
            }

            // Reached for any value without a case, including an arbitrary integer cast to the
            // enum.
            return null;
        }

        public static YAxisPosition? ToYAxisPosition(this AxisPosition @this)
        {
            switch (@this)
            {
                case AxisPosition.FC_AXIS_ALTERNATE: return YAxisPosition.Right;
                case AxisPosition.FC_AXIS_NORMAL: return YAxisPosition.Left;
                case AxisPosition.FC_AXIS_MIDDLE: return YAxisPosition.Baseline;
                case AxisPosition.FC_AXIS_BOTH: return YAxisPosition.Both;
                case AxisPosition.FC_AXIS_HIDDEN: return YAxisPosition.Hidden;
            }

            // As above, unmatched values, such as an out-of-range parsed integer, return null.
            return null;
        }
    }
}
