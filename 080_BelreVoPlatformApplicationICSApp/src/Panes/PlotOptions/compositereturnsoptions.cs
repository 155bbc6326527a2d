/*
 * Defines two parallel value objects for the composite returns and composite weighting options.
 * Each pairs an enum value with its display text. For either kind, Current reads the value a
 * series is set to, and SupportedBy lists every enum value when the series supports that option,
 * or nothing when it does not. Both build their text with GetDisplayDescription. As a result, the
 * Current result equals the matching SupportedBy entry under the value-based Equals, and can be
 * used to select it in a list.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public class DisplayCompositeReturns : IEquatable<DisplayCompositeReturns>
    {
        public DisplayCompositeReturns(CompositeReturnsOptions id, string description)
        {
            _id = id;
            _description = description;
        }

        public string Description
        {
            get { return _description; }
        }

        public CompositeReturnsOptions Id
        {
            get { return _id; }
        }

        private readonly CompositeReturnsOptions _id;

        private readonly string _description;

        /// <summary>
        /// Reads the series' current composite returns setting and pairs it with its display
        /// description.
        /// </summary>
        public static DisplayCompositeReturns Current(SeriesProxy series)
        {
            if (null == series) { throw new System.ArgumentException("series"); }
            CompositeReturnsOptions id = series.SeriesMenuInfo.CompositeReturns;
            string description = id.GetDisplayDescription();

            return new DisplayCompositeReturns(id, description);
        }

        /// <summary>
        /// Enum.GetValues returns the values sorted by their underlying numeric value. Select is
        /// deferred, so each enumeration builds new instances. A series without composite returns
        /// support yields an empty sequence rather than null.
        /// </summary>
        public static IEnumerable<DisplayCompositeReturns> SupportedBy(SeriesProxy series)
        {
            if (series.SupportsCompositeReturns)
            {
                var supportedReturns = Enum.GetValues(typeof(CompositeReturnsOptions))
                                           .Cast<CompositeReturnsOptions>();

                return supportedReturns.Select(x => new DisplayCompositeReturns(x, x.GetDisplayDescription()));
            }
            else
            {
                return Enumerable.Empty<DisplayCompositeReturns>();
            }
        }

        /// <summary>
        /// Both the enum value and the culture-compared description must match.
        /// </summary>
        public bool Equals(DisplayCompositeReturns other)
        {
            if (other == null) return false;
            return this._id == other._id
                && string.Equals(this._description, other._description, StringComparison.CurrentCulture);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as DisplayCompositeReturns);
        }

        public override int GetHashCode()
        {
            // The description is hashed with the current-culture comparer to stay consistent with
            // Equals.
            return this._id.GetHashCode()
                ^ StringComparer.CurrentCulture.GetHashCode(this._description);
        }

        public override string ToString()
        {
            string description = Description;
            Contract.Ensures(description != null, "Contract.Result<string>() != null");
            return description;
        }

        /// <summary>
        /// object.Equals handles nulls and identical references before reaching the typed Equals.
        /// </summary>
        public static bool operator ==(DisplayCompositeReturns lhs, DisplayCompositeReturns rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(DisplayCompositeReturns lhs, DisplayCompositeReturns rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }

    public class DisplayCompositeWeightings : IEquatable<DisplayCompositeWeightings>
    {
        public DisplayCompositeWeightings(CompositeWeightingOptions id, string description)
        {
            _id = id;
            _description = description;
        }

        public string Description
        {
            get { return _description; }
        }

        public CompositeWeightingOptions Id
        {
            get { return _id; }
        }

        private readonly CompositeWeightingOptions _id;

        private readonly string _description;

        /// <summary>
        /// Same shape as DisplayCompositeReturns.Current, but it reads the series' composite
        /// weightings setting.
        /// </summary>
        public static DisplayCompositeWeightings Current(SeriesProxy series)
        {
            if (null == series) { throw new System.ArgumentException("series"); }
            CompositeWeightingOptions id = series.SeriesMenuInfo.CompositeWeightings;
            string description = id.GetDisplayDescription();

            return new DisplayCompositeWeightings(id, description);
        }

        /// <summary>
        /// Every weighting option is offered when the series supports weightings. Otherwise the
        /// sequence is empty.
        /// </summary>
        public static IEnumerable<DisplayCompositeWeightings> SupportedBy(SeriesProxy series)
        {
            if (series.SupportsCompositeWeightings)
            {
                var supportedWeightings = Enum.GetValues(typeof(CompositeWeightingOptions))
                                              .Cast<CompositeWeightingOptions>();

                return supportedWeightings.Select(x => new DisplayCompositeWeightings(x, x.GetDisplayDescription()));
            }
            else
            {
                return Enumerable.Empty<DisplayCompositeWeightings>();
            }
        }

        public bool Equals(DisplayCompositeWeightings other)
        {
            if (other == null) return false;
            // Equal only when both the enum value and the culture-compared description match.
            return this._id == other._id
                && string.Equals(this._description, other._description, StringComparison.CurrentCulture);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as DisplayCompositeWeightings);
        }

        public override int GetHashCode()
        {
            return this._id.GetHashCode()
                ^ StringComparer.CurrentCulture.GetHashCode(this._description);
        }

        public override string ToString()
        {
            string description = Description;
            Contract.Ensures(description != null, "Contract.Result<string>() != null");
            return description;
        }

        public static bool operator ==(DisplayCompositeWeightings lhs, DisplayCompositeWeightings rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(DisplayCompositeWeightings lhs, DisplayCompositeWeightings rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }

}
