/*
 * Presents a valuation line series, a line derived from a parent series, as an editable view
 * model. Read values come from properties bound or transformed from the valuation line proxy. The
 * setters send requests to that proxy and do not store the value, so a getter changes only once
 * the proxy reports its own change. The per-share value is computed from the last date price and
 * the resolved denominator, and setting it is turned back into a specific denominator value.
 * Description, options and replacing the series are not offered.
 */
using BelreVo.Platform.Application.ICS.Application.AddSeriesWidget;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using static BelreVo.Platform.Application.ICS.Model.ValuationLineSeries;
using BelreVo.Platform.Application.ICS.Utilities;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public class ValuationLineSeriesViewModel : SeriesViewModel
    {
        /// <summary>
        /// Computed once for the type and shared by every instance; it supplies the denominator
        /// type choices through DenominatorTypes.
        /// </summary>
        private static readonly IEnumerable<PerShareValuationDenominatorType> _denominatorTypes =
            typeof(PerShareValuationDenominatorType).EnumAsEnumerable<PerShareValuationDenominatorType>();
        public IEnumerable<PerShareValuationDenominatorType> DenominatorTypes => _denominatorTypes;

        #region Fields
        private readonly BoundProperty<double> _linePosition;
        private readonly BoundProperty<int> _parentSeriesIndex;
        private readonly TransformedProperty<PerShareDenominatorInfo, PerShareValuationDenominatorType> _perShareValutionDenominatorType;
        private readonly TransformedProperty<PerShareDenominatorInfo, double> _pershareDenominatorValue;
        private readonly BoundProperty<double> _lastDatePrice;
        private readonly BoundProperty<double> _perShareDenominatorResolvedValue;
        private readonly ComputedProperty<double> _perShareValue;
        /// <summary>
        /// Valid because the constructor only accepts a ValuationLineSeriesProxy, which the base
        /// stores as _Series.
        /// </summary>
        private ValuationLineSeriesProxy Series => (ValuationLineSeriesProxy)_Series;
        private readonly TransformedProperty<string, string> _idLabel;
        #endregion

        public ValuationLineSeriesViewModel(IServiceProvider services, ChartProxy chart, PlotViewModel plot, ValuationLineSeriesProxy model) 
                : base(services, chart, plot, model)
        {
            _linePosition = BindProperty<double>(nameof(LinePosition), Series);
            _parentSeriesIndex = BindProperty<int>(nameof(ParentSeriesIndex), Series);
            // Both this and the next property are read from the one PerShareDenominator value on
            // the proxy, so a single update there refreshes the denominator value and its type
            // together.
            _pershareDenominatorValue = TransformProperty<PerShareDenominatorInfo, double>(nameof(PerShareDenominatorValue), Series, info => info.DenominatorValue, nameof(Series.PerShareDenominator));
            _perShareValutionDenominatorType = TransformProperty<PerShareDenominatorInfo, PerShareValuationDenominatorType>(nameof(PerShareValuationDenominatorType), Series, info => info.DenominatorType, nameof(Series.PerShareDenominator));
            _lastDatePrice = BindProperty<double>(nameof(LastDatePrice), _Series);
            // The resolved value is bound to the proxy property named PerShareDenominatorValue,
            // while this view model's own PerShareDenominatorValue comes from the
            // PerShareDenominator info.
            _perShareDenominatorResolvedValue = BindProperty<double>(nameof(PerShareDenominatorResolvedValue), _Series, nameof(PerShareDenominatorValue));
            // For example, a price of 50 with a resolved denominator of 2.5 gives 20; a
            // denominator of 0 gives NA.Val instead of dividing.
            _perShareValue = ComputeProperty(nameof(PerShareValue), () => PerShareDenominatorResolvedValue != 0 ? LastDatePrice / PerShareDenominatorResolvedValue : NA.Val);
            // Without these dependencies PerShareValue would not be recomputed when the price or
            // resolved denominator changes.
            _perShareValue.AddDependency(this, nameof(LastDatePrice));
            _perShareValue.AddDependency(this, nameof(PerShareDenominatorResolvedValue));

            // Tracks the proxy's ParentSeriesShortName property, so a parent named X is labelled
            // "X (Theoretical)".
            _idLabel = TransformProperty<string, string>(IdLabelPropertyName,
                                         model,
                                         shortName => $"{shortName} (Theoretical)",
                                         "ParentSeriesShortName");
            // One shared command that does nothing, so refreshing or applying options has no
            // effect for this series.
            RelayCommand nop = new RelayCommand(() => { });
            RefreshOptionsCommand = nop;
            ApplyOptionsCommand = nop;
        }

        
        public double PerShareValue 
        {
            get => _perShareValue.Value;
            // Inverts the getter. With a price of 50, entering 20 sets the denominator to 50 / 20
            // = 2.5, and entering 0 sets it to NA.Val. The getter shows the new value only after
            // the proxy updates.
            set
            {
                if (value == 0)
                {
                    PerShareDenominatorValue = NA.Val;
                }
                else
                {
                    PerShareDenominatorValue = LastDatePrice / value;
                }
            }
        }
        public double PerShareDenominatorResolvedValue => _perShareDenominatorResolvedValue.Value;
        public double LastDatePrice => _lastDatePrice.Value;

        /// <summary>
        /// The static number used to compute this value line.
        /// </summary>
        public double PerShareDenominatorValue
        {
            get => _pershareDenominatorValue.Value;
            // Any value written here switches the denominator to a specific value, even if the
            // type was ParentSeries.
            set => Series.SetPerShareDenominatorAsync(PerShareDenominatorInfo.CreateSpecificValueDenominator( value ));
        }
        /// <summary>
        /// Do calculations based off of the parent series' value at this line, or for a specific position on the x-axis.
        /// </summary>
        public PerShareValuationDenominatorType PerShareValuationDenominatorType
        {
            get => _perShareValutionDenominatorType.Value;
            set
            {
                // ParentSeries asks the proxy for a parent-based denominator, and Value starts a
                // specific denominator from the current LinePosition. Any other enum value throws.
                switch (value)
                {
                    case PerShareValuationDenominatorType.ParentSeries:
                        Series.SetPerShareDenominatorAsync(PerShareDenominatorInfo.CreateParentBasedDenominator());
                        break;
                    case PerShareValuationDenominatorType.Value:
                        Series.SetPerShareDenominatorAsync(PerShareDenominatorInfo.CreateSpecificValueDenominator(LinePosition));
                        break;
                    default:
                        throw new ArgumentOutOfRangeException("Denominator setting was outside the range of expected values");
                }
            }
        }
        /// <summary>
        /// Which series of the underlying plots it relies upon.
        /// </summary>
        public int ParentSeriesIndex
        {
            get => _parentSeriesIndex.Value;
            // Only sends the request; the getter keeps returning the bound value until the proxy
            // reports the index changed.
            set => Series.SetParentSeriesIndexAsync(value);
        }
        /// <summary>
        /// Position along the line
        /// </summary>
        public double LinePosition
        {
            get => _linePosition.Value;
            // Forwarded like the other setters; the bound value follows once the proxy raises its
            // change.
            set => Series.SetLinePositionAsync(value);
        }

        /// <summary>
        /// The largest int, so this series compares after every other series ordinal.
        /// </summary>
        public override int Ordinal => int.MaxValue;
        public override string IdLabel => _idLabel.Value;
        /// <summary>
        /// These three members throw on access, so nothing may read them for a valuation line
        /// series.
        /// </summary>
        public override string Description => throw new NotSupportedException();
        public override SeriesBaseOptionsViewModel Options => throw new NotSupportedException();
        public override ReplaceSeriesWidgetViewModel ReplaceSeriesWidget => throw new NotSupportedException();
        public override bool CanReplace => false;
        public override bool CanDelete => false;
    }
}
