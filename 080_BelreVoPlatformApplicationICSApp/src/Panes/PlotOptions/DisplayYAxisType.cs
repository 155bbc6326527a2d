/*
 * Pairs a Y axis type with its display description, so a plot options list can show axis choices
 * and match the series' current axis by value. Current takes the axis stored on the series.
 * SupportedBy yields a fixed set of axis types and adds one more when the series' chart type
 * behavior allows the automatic axis. Descriptions come from GetDisplayDescription on each axis
 * value, and equality, hashing and the == operators all use the id and description together.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Display target series type.
    /// </summary>
    public class DisplayYAxisType : IEquatable<DisplayYAxisType>
    {
        #region Fields (2)

        private readonly AxisType _Id;
        private readonly string _Description;

        #endregion Fields

        #region Methods (2) 

        /// <summary>
        /// Gets the current.
        /// </summary>
        /// <param name="series">The series.</param>
        /// <returns>A <see cref="DisplayYAxisType" />.</returns>
        public static DisplayYAxisType Current(SeriesProxy series)
        {
            // The series' own axis setting is used as is; unlike the draw style variant, there is
            // no service lookup and no fallback text.
            var id = series.Axis;
            var description = id.GetDisplayDescription();
            return new DisplayYAxisType(id, description);
        }

        /// <summary>
        /// Gets all supported series type for target series and return them as a collection.
        /// </summary>
        /// <param name="series">The series.</param>
        /// <returns>
        /// All supported series type for target series.
        /// </returns>
        public static IEnumerable<DisplayYAxisType> SupportedBy(SeriesProxy series)
        {
            // Add Left axis
            yield return new DisplayYAxisType(AxisType.AXIS_LEFT,
                AxisType.AXIS_LEFT.GetDisplayDescription());
            // Entries are yielded lazily in this fixed order whatever the series is; the series
            // argument is read only after these four entries, for the conditional one.
            yield return new DisplayYAxisType(AxisType.AXIS_BOTH,
                AxisType.AXIS_BOTH.GetDisplayDescription());
            yield return new DisplayYAxisType(AxisType.AXIS_AUTO,
                AxisType.AXIS_AUTO.GetDisplayDescription());
            // Add Right axis
            yield return new DisplayYAxisType(AxisType.AXIS_RIGHT,
                AxisType.AXIS_RIGHT.GetDisplayDescription());
           // Add CanUseAutoAxis instances
           if (series.ChartTypeBehavior.CanUseAutoAxis)
            {
            yield return new DisplayYAxisType(AxisType.AXIS_AUTO,
                AxisType.AXIS_AUTO.GetDisplayDescription());
        }
        }
        #endregion Methods
        /// <summary>
        /// The Y axis type
        /// </summary>
        public AxisType Id
        {
            get
            {
                return _Id;
            }
        }

        /// <summary>
        /// The draw style description.
        /// </summary>
        public string Description
        {
            get
            {
                return _Description;
            }
        }

        #region Constructors (1) 

        private DisplayYAxisType(AxisType id, string description)
        {
            _Id = id;
            _Description = description;
        }

        #endregion Constructors

        #region Operators (4)

        public bool Equals(DisplayYAxisType other)
        {
            // The cast makes this use the overloaded ==, which goes through object.Equals and
            // returns false for null without re-entering this method.
            if (other == (DisplayYAxisType)null)
            {
                return false;
            }
            // The axis value and its description must both match, and the text is compared with
            // the current culture.
            return _Id == other._Id && string.Equals(_Description, other._Description, StringComparison.CurrentCulture);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as DisplayYAxisType);
        }

        public override int GetHashCode()
        {
            // Hashes the text with the same current-culture comparer as Equals, so equal instances
            // give equal hashes.
            return _Id.GetHashCode() ^ StringComparer.CurrentCulture.GetHashCode(_Description);
        }

        public override string ToString()
        {
            // Returns the description, so a control that displays items through ToString shows
            // this text.
            Contract.Ensures(Contract.Result<string>() != null);
            return Description;
        }

        #endregion Operators

        public static bool operator ==(DisplayYAxisType lhs, DisplayYAxisType rhs)
        {
            // Static object.Equals handles null on either side before it calls the instance
            // Equals.
            return Equals(lhs, rhs);
        }

        public static bool operator !=(DisplayYAxisType lhs, DisplayYAxisType rhs)
        {
            return !Equals(lhs, rhs);
        }
    }
}
