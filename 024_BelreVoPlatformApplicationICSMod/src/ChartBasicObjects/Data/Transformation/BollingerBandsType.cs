/*
 * Maps chart object type names to one of three fixed Bollinger band kinds, each carrying its short
 * FQL name. The constructor is private, so High, Low and Average are the only instances, and
 * callers can compare them by reference.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using System.Diagnostics.Contracts;

    internal class BollingerBandsType
    {
        public static readonly BollingerBandsType High = new BollingerBandsType("HI");
        public static readonly BollingerBandsType Low = new BollingerBandsType("LO");
        public static readonly BollingerBandsType Average = new BollingerBandsType("AVG");

        private readonly string _fqlName;

        public string FqlName
        {
            get { return this._fqlName; }
        }

        private BollingerBandsType(string fqlName)
        {
            this._fqlName = fqlName;
        }

        /// <summary>
        /// True only for the three exact, case-sensitive names matched below.
        /// </summary>
        public static bool IsDataBollingerBand(string dataType)
        {
            return GetBollingerBandsTypeFromObjectType(dataType) != null;
        }

        public static BollingerBandsType GetBollingerBandsTypeFromObjectType(string type)
        {
            switch (type)
            {
                case "Bollinger Band Avg":
                    return BollingerBandsType.Average;
                case "Bollinger Band Hi":
                    return BollingerBandsType.High;
                case "Bollinger Band Lo":
                    return BollingerBandsType.Low;
                default:
                    // Any other string, including null, yields null, which IsDataBollingerBand
                    // reads as not a band.
                    return null;
            }
        }
    }
}
