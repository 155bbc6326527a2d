/*
 * Produces the negative directional indicator, the smoothed downward movement as a percentage of
 * the smoothed true range, using the warm-up and bar handling of
 * AverageDirectionIndexBaseTransformation.
 */
using System;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    /// <summary>
    /// https://www.incrediblecharts.com/indicators/directional_movement_index.php
    /// </summary>
    public class AverageDirectionIndexDiNegTransformation : AverageDirectionIndexBaseTransformation
    {
        public const string Id = "ADX Di-";
        public override IIntradayTransformation Copy()
        {
            return new AverageDirectionIndexDiNegTransformation(AdxSmoothing, Append);
        }

        public AverageDirectionIndexDiNegTransformation(int adxSmoothing, bool append)
            : base(adxSmoothing, append)
        {
        }

        protected override double CalculateResult(DateTime dt, TrvUpDown smoothed, bool newTick)
        {
            // NA is returned while either input is NA or the true range is about zero, which
            // avoids a division by zero; otherwise Down 5 over Trv 20 gives 25.
            var tooEarly = smoothed.Trv == NA.Val || smoothed.Down == NA.Val ||
                           smoothed.Trv.AlmostEqual(0);

            double result = NA.Val;
            if (!tooEarly)
            {
                result = smoothed.Down/smoothed.Trv*100;
            }
            return result;
        }
    }
}
