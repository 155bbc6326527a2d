/*
 * Immutable set of three colours whose meaning depends on the factory used. The up/down,
 * actual/estimate, alternating-day and on/off-hour properties are aliases: every "first" role
 * reads slot one and every "second" role reads slot two. Only the up/down factory fills the third
 * slot; the others leave it as default(Color).
 */
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    // the parameters for all color pertaining series data types, such as bar, col, cc bar, area, candle sticks..
    public struct ColorParameters
    {
        #region interface

        public Color UpColor
        {
            get
            {
                return _color1;
            }
        }

        /// <summary>
        /// DownColor, DayColorTwo, OffHourColor and EstimatesColor all return this same slot.
        /// </summary>
        public Color DownColor
        {
            get
            {
                return _color2;
            }
        }

        public Color NeutralColor
        {
            get
            {
                return _color3;
            }
        }

        public Color DayColorOne
        {
            get
            {
                return _color1;
            }
        }

        public Color DayColorTwo
        {
            get
            {
                return _color2;
            }
        }

        public Color OnHourColor
        {
            get
            {
                return _color1;
            }
        }

        public Color OffHourColor
        {
            get
            {
                return _color2;
            }
        }

        public Color ActualColor
        {
            get
            {
                return _color1;
            }
        }

        public Color EstimatesColor
        {
            get
            {
                return _color2;
            }
        }



        public static ColorParameters CreateUpDownParameters(Color upColor, Color downColor, Color neutralColor)
        {
            return new ColorParameters(upColor, downColor, neutralColor);
        }

        /// <summary>
        /// NeutralColor of the result is default(Color).
        /// </summary>
        public static ColorParameters CreateActEstParameters(Color actColor, Color estColor)
        {
            return new ColorParameters(actColor, estColor, default(Color));
        }

        public static ColorParameters CreateAlternatingDayParameters(Color dayColorOne, Color dayColorTwo)
        {
            return new ColorParameters(dayColorOne, dayColorTwo, default(Color));
        }

        public static ColorParameters CreateOffHourParameters(Color onHourColor, Color offHourColor)
        {
            return new ColorParameters(onHourColor, offHourColor, default(Color));
        }
        #endregion

        #region privates

        private readonly Color _color1;
        private readonly Color _color2;
        private readonly Color _color3;

        private ColorParameters(Color color1, Color color2, Color color3)
            : this()
        {
            _color1 = color1;
            _color2 = color2;
            _color3 = color3;

        }

        #endregion

        /// <summary>
        /// Never assigned, so all three colours are default(Color).
        /// </summary>
        public static readonly ColorParameters Nill;
    }
}
