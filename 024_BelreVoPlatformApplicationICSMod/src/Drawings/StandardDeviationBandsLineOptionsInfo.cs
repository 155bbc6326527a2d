/*
 * Immutable holder for the line options of the first, second and third standard deviation bands.
 * Each band is an optional series line that can be enabled or disabled on its own. All three are
 * required non-null at construction, and With builds a modified copy rather than changing an
 * instance.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class StandardDeviationBandsLineOptionsInfo
    {
        private readonly OptionalSeriesLineOptionsInfo _firstDeviationLineOptions;
        private readonly OptionalSeriesLineOptionsInfo _secondDeviationLineOptions;
        private readonly OptionalSeriesLineOptionsInfo _thirdDeviationLineOptions;

        public OptionalSeriesLineOptionsInfo FirstDeviationLineOptions
        {
            get
            {
                return _firstDeviationLineOptions;
            }
        }

        public OptionalSeriesLineOptionsInfo SecondDeviationLineOptions
        {
            get
            {
                return _secondDeviationLineOptions;
            }
        }

        public OptionalSeriesLineOptionsInfo ThirdDeviationLineOptions
        {
            get
            {
                return _thirdDeviationLineOptions;
            }
        }

        public StandardDeviationBandsLineOptionsInfo(OptionalSeriesLineOptionsInfo firstDeviation, OptionalSeriesLineOptionsInfo secondDeviation, OptionalSeriesLineOptionsInfo thirdDeviation)
        {
            Contract.Requires(firstDeviation != null);
            Contract.Requires(secondDeviation != null);
            Contract.Requires(thirdDeviation != null);
            
            _firstDeviationLineOptions = firstDeviation;
            _secondDeviationLineOptions = secondDeviation;
            _thirdDeviationLineOptions = thirdDeviation;
        }

        /// <summary>
        /// A null argument keeps that band's current options, so a caller changes one band by
        /// passing only it, for example With(secondDeviation: x). Starting from a valid instance,
        /// the constructor's Requires checks therefore always receive non-null values.
        /// </summary>
        public StandardDeviationBandsLineOptionsInfo With(OptionalSeriesLineOptionsInfo firstDeviation = null, OptionalSeriesLineOptionsInfo secondDeviation = null, OptionalSeriesLineOptionsInfo thirdDeviation = null)
        {
            return new StandardDeviationBandsLineOptionsInfo(firstDeviation ?? FirstDeviationLineOptions,
                secondDeviation ?? SecondDeviationLineOptions, thirdDeviation ?? ThirdDeviationLineOptions);
        }
    }
}
