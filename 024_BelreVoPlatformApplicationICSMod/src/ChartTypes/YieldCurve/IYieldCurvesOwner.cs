/*
 * Declares the contract for an object that exposes its yield curves as series and can be told that
 * the spread mode changed, plus an enum choosing yield or basis-point units for the y axis.
 */
using System.Collections.ObjectModel;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.DataSources;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve
{
    public interface IYieldCurvesOwner
    {
        /// <summary>
        /// Returned as a ReadOnlyCollection, so callers can't add or remove curves through this
        /// list.
        /// </summary>
        ReadOnlyCollection<ICS_Series> Curves
        {
            get;
        }

        void SpreadModeUpdated();
    }
    /// <summary>
    /// Determines the units for the y axis.
    /// </summary>
    public enum YieldUnit
    {

        /// <summary>
        /// Standard yield units.
        /// </summary>
        Yield,

        /// <summary>
        /// Basis points.
        /// </summary>
        Basis
    }
}
