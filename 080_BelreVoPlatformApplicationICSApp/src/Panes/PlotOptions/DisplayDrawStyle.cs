/*
 * Wraps a series draw style as an immutable id and display text pair, so a plot options list can
 * show styles and compare them by value. Current reads the series' draw style id from the chart
 * service and resolves its name, using a resource text when resolution fails. SupportedBy lists
 * the draw styles the series library allows for the series' type, then appends the current style
 * if that list does not include it. Both factories get the chart wrapper from the service
 * provider. Instances compare by id and description together.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Display suitable draw style by series type.
    /// </summary>
    public class DisplayDrawStyle : IEquatable<DisplayDrawStyle>
    {
        #region Constants (1)

        /// <summary>
        /// Attribute key passed to the chart when Current reads a series' draw style id.
        /// </summary>
        private const string DrawStyleAttributeName = "DrawStyle";

        #endregion Constants

        #region Fields (2)

        private readonly long _Id;
        private readonly string _Description;

        #endregion Fields

        #region Methods (2) 

        /// <summary>
        /// Gets the current.
        /// </summary>
        /// <param name="series">The series.</param>
        /// <param name="services">The services.</param>
        /// <returns>A <see cref="DisplayDrawStyle" />.</returns>
        public static DisplayDrawStyle Current(SeriesProxy series, IServiceProvider services)
        {
            var chart = services.GetServiceOrThrow<IChartWrapper>();
            var id = chart.GetAttribute<long>(series.Name, GetFlags.GET_NO_FLAGS, DrawStyleAttributeName);
            var description = string.Empty;
            // When resolution fails, the id is kept and only the text is replaced, so an
            // unresolved style still appears in lists with a readable placeholder.
            if (!chart.ResolveDrawStyleName(id, ref description))
            {
                description = PlotOptionsResources.InvalidDrawStyleName;
            }
            return new DisplayDrawStyle(id, description);
        }

        /// <summary>
        /// Gets all supported draw styles for target series and return them as a collection.
        /// </summary>
        /// <param name="series">The series.</param>
        /// <param name="services">The services.</param>
        /// <returns>
        /// All supported drawStyles for target series.
        /// </returns>
        public static IEnumerable<DisplayDrawStyle> SupportedBy(SeriesProxy series, IServiceProvider services)
        {
            // Because this is an iterator, nothing here runs until enumeration starts, and each
            // new enumeration queries the services again; any error from getting a service
            // surfaces on the first MoveNext, not at the call.
            var chart = services.GetServiceOrThrow<IChartWrapper>();
            var seriesLibrary = services.GetServiceOrThrow<Model.Services.ISeriesLibrary>();
            Model.ChartBasicObjects.Series.SeriesBehavior seriesBase;
            var menuInfo = series.SeriesMenuInfo;
            // A series id the library does not know, or a failed batch name lookup below, ends the
            // sequence empty instead of throwing.
            if(!seriesLibrary.TryGetSeries(menuInfo.SeriesId, out seriesBase))
            {
                yield break;
            }
            IDictionary<long, string> resolvedNames = null;
            if (!chart.ResolveDrawStyleNames(seriesBase.DrawStyleIds, ref resolvedNames))
            {
                yield break;
            }
            foreach (var drawStyleId in seriesBase.DrawStyleIds)
            {
                yield return new DisplayDrawStyle(drawStyleId, resolvedNames[drawStyleId]);
            }
            // The current style is appended last only when the series type does not list it, so
            // the selector can still show the style already set. For example, with DrawStyleIds
            // {1, 2} and a current id of 5 the result is 1, 2, 5; with a current id of 2 it is
            // just 1, 2.
            var current = Current(series, services);
            if (!seriesBase.DrawStyleIds.Contains(current.Id))
            {
                yield return current;
            }
        }
        #endregion Methods

        /// <summary>
        /// The draw style id.
        /// </summary>
        public long Id
        {
            get
            {
                return _Id;
            }
        }

        /// <summary>
        /// The draw style desctiption.
        /// </summary>
        public string Description
        {
            get
            {
                return _Description;
            }
        }

        #region Constructors (1) 

        private DisplayDrawStyle(long id, string description)
        {
            _Id = id;
            _Description = description;
        }

        #endregion Constructors

        #region Operators (4)

        public bool Equals(DisplayDrawStyle other)
        {
            // The cast sends this through the overloaded ==, which calls object.Equals(other,
            // null); that returns false for a non-null argument without calling back into this
            // method, so there is no recursion.
            if (other == (DisplayDrawStyle)null)
            {
                return false;
            }
            return _Id == other._Id && string.Equals(_Description, other._Description, StringComparison.CurrentCulture);
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as DisplayDrawStyle);
        }

        public override int GetHashCode()
        {
            // Uses the same current-culture comparer as Equals, so instances that compare equal
            // produce equal hashes.
            return _Id.GetHashCode() ^ StringComparer.CurrentCulture.GetHashCode(_Description);
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return Description;
        }

        #endregion Operators

        public static bool operator ==(DisplayDrawStyle lhs, DisplayDrawStyle rhs)
        {
            // Static object.Equals treats two nulls as equal and a single null as unequal, and
            // otherwise calls Equals(object).
            return Equals(lhs, rhs);
        }

        public static bool operator !=(DisplayDrawStyle lhs, DisplayDrawStyle rhs)
        {
            return !Equals(lhs, rhs);
        }
    }
}
