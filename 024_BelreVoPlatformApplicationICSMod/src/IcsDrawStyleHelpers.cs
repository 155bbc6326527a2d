namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Generic;
    using Core.LoggerExtensions;
    using BelreVo.Interop.WelleDor;
    using log4net;

    /// <summary>
    /// Helpers for the <see cref="IcsDrawStyle"/>.
    /// </summary>
    public static class IcsDrawStyleHelpers
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(IcsDrawStyleHelpers));

        #region Public
        /// <summary>
        /// Creates the particular draw style specified by the fds chart draw style.
        /// </summary>
        /// <param name="fdsChartDrawStyle">The draw style to create.</param>
        /// <returns>The <see cref="IcsDrawStyle"/>.</returns>
        public static IcsDrawStyle CreateDrawStyle(DrawStyle fdsChartDrawStyle)
        {
            // Picks the category from the chart style alone, with no check against a series.
            return new IcsDrawStyle(DrawStyleCategoryHelper.GetDrawStyleCategoryFromFdsChartDrawStyle(fdsChartDrawStyle), fdsChartDrawStyle);
        }

        /// <summary>
        /// Gets the draw style transaction ticket based off the draw style.
        /// </summary>
        /// <remarks>
        /// The series must contain enough y-dimensional data to support the specified draw style.  
        /// </remarks>
        /// <param name="drawStyle">The draw style to process.</param>
        /// <param name="primarySeries">The primary series on which to apply the changes.</param>
        /// <returns>A transaction ticket based on the <paramref name="drawStyle"/>.</returns>
        public static DrawStyleTransactionTicket GetDrawStyleTransactionTicket(this IcsDrawStyle drawStyle, ICS_Series primarySeries)
        {
            DrawStyleTransactionTicket ticket;
            if (TryGetDrawStyleTransactionTicket(drawStyle, primarySeries, out ticket) == false)
            {
                // The log helper builds and throws the exception, so the return below only runs
                // when a ticket was found.
                Log.CreateExceptionAndThrow<InvalidOperationException>("Could not create draw style transaction ticket for any candidate draw style", (s) => new InvalidOperationException(s));
            }

            return ticket;
        }

        /// <summary>
        /// Attempts to get a draw style transaction ticket for the specified draw style.
        /// </summary>
        /// <remarks>
        /// The series must contain enough y-dimensional data to support the specified draw style.  For example, if you request a "line" draw style, but the 
        /// series only consists of a OHLC data set, it will return false.
        /// </remarks>
        /// <param name="drawStyle">The draw style to candidate.</param>
        /// <param name="primarySeries">The primary series that will be applied the draw style.</param>
        /// <param name="ticket">The ticket.</param>
        /// <returns>True if it could create one, false otherwise.</returns>
        public static bool TryGetDrawStyleTransactionTicket(this IcsDrawStyle drawStyle, ICS_Series primarySeries, out DrawStyleTransactionTicket ticket)
        {
            // Tries in order: the requested category, then unknown, then line; the first series
            // role map that fits wins.
            if (TryGetTicketForDrawStyleCategory(primarySeries, drawStyle, out ticket))
            {
                return true;
            }

            // Keeps the same chart style but uses the unknown category's numeric roles.
            var unknownDrawStyle = new IcsDrawStyle(UnknownDrawStyleCategory.Instance, drawStyle.FdsChartDrawStyle);
            if (TryGetTicketForDrawStyleCategory(primarySeries, unknownDrawStyle, out ticket))
            { 
                return true;
            }

            // If we did not get a ticket for unknown, there may be other close roles we can candidate for line draw style category commands.
            DrawStyle fallBackFdsChartDrawStyle = DrawStyle.FC_DRAW_NONE;
            // Keeps the requested chart style only when it already maps to unknown; otherwise the
            // line attempt uses FDS_DS_UNKNOWN.
            if (UnknownDrawStyleCategory.Instance == DrawStyleCategoryHelper.GetDrawStyleCategoryFromFdsChartDrawStyle(drawStyle.FdsChartDrawStyle))
            {
                fallBackFdsChartDrawStyle = drawStyle.FdsChartDrawStyle;
            }

            var lineDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, fallBackFdsChartDrawStyle);
            if (TryGetTicketForDrawStyleCategory(primarySeries, lineDrawStyle, out ticket))
            {
                return true;
            }

            return false;
        }

        #endregion Public

        #region Private
        /// <summary>
        /// ticket is null whenever this returns false.
        /// </summary>
        private static bool TryGetTicketForDrawStyleCategory(ICS_Series series, IcsDrawStyle drawStyle, out DrawStyleTransactionTicket ticket)
        {
            IDictionary<string, ICS_Data> roleMap;
            if (series.TryGetDrawStyleRoleMap(drawStyle, out roleMap))
            {
                // Both the values and the whole role map are passed, so the ticket sees each data
                // item and its role.
                ticket = new DrawStyleTransactionTicket(drawStyle, roleMap.Values, roleMap);
                return true;
            }

            ticket = null;
            return false;
        }

        #endregion Private
    }
}
