/*
 * Turns a context-relative date into a concrete one, using the chart's state, a date resolution
 * service or a per-ticker trading record cache, all passed to the constructor and held read-only.
 * GetResolvedCRD branches on the date's enum. GetFqlCompliantDate resolves first and only then
 * formats, so callers get a concrete date string rather than the relative marker.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ContextRelativeDateResolver
    {
        #region Instance Fields

        private readonly ContextRelativeDate _contextRelativeDate;
        private readonly ICS_Chart _chart;
        private readonly IDateResolutionService _dateResolutionService;
        private readonly TradingRecordCache _tradingRecordCache;

        #endregion

        public ContextRelativeDate Date => _contextRelativeDate;

        #region GetResolvedCRD

        /// <summary>
        /// Resolves any contextual (relative) dates
        /// </summary>
        public ContextRelativeDate GetResolvedCRD()
        {
            // Chart start and end resolve to whatever the chart's state holds at call time, so the
            // result follows later changes to the chart.
            if (ContextRelativeDateEnum.ChartStartDate == _contextRelativeDate.DateEnum)
            {
                return _chart.State.StartDate;
            }

            if (ContextRelativeDateEnum.ChartEndDate == _contextRelativeDate.DateEnum)
            {
                return _chart.State.EndDate;
            }

            if (ContextRelativeDateEnum.EconLastDate == _contextRelativeDate.DateEnum ||
                ContextRelativeDateEnum.EconFirstDate == _contextRelativeDate.DateEnum)
            {
                // Both econ cases share one service call keyed by the enum itself, so the service
                // decides between first and last.
                return new ContextRelativeDate(_dateResolutionService.GetResolvedEconDate(_contextRelativeDate.DateEnum), null);
            }

            if (ContextRelativeDateEnum.FirstTradingRecord == _contextRelativeDate.DateEnum ||
                ContextRelativeDateEnum.LastTradingRecord == _contextRelativeDate.DateEnum)
            {
                // The chart's primary ticker keys the trading record lookup. With no ticker the
                // lookup is skipped and matchedTradeDate stays empty.
                string dateString = _chart.PrimaryTicker;
                string matchedTradeDate = string.Empty;

                if (!string.IsNullOrEmpty(dateString))
                {
                    matchedTradeDate = _tradingRecordCache.GetTradingRecord(dateString).GetRecord(_contextRelativeDate.DateEnum);
                }

                // An empty or NA record falls back to Latest instead of failing; for example, a
                // chart with no primary ticker asking for FirstTradingRecord resolves to Latest.
                if (string.IsNullOrEmpty(matchedTradeDate) || matchedTradeDate == NA.Val)
                {
                    return new ContextRelativeDate(ContextRelativeDateEnum.Latest);
                }

                return new ContextRelativeDate(matchedTradeDate);
            }

            // Every other enum value passes through as the original object.
            return _contextRelativeDate;
        }

        #endregion

        public string GetFqlCompliantDate()
        {
            return GetResolvedCRD().GetFqlCompliantString();
        }

        public ContextRelativeDateResolver(ContextRelativeDate date, ICS_Chart chart, IDateResolutionService dateResolutionService, TradingRecordCache tradingRecordCache)
        {
            // These preconditions are enforced only when Code Contracts runtime checking is
            // enabled in the build.
            Contract.Requires(null != date);
            Contract.Requires(null != chart);
            Contract.Requires(null != dateResolutionService);
            Contract.Requires(null != tradingRecordCache);

            _contextRelativeDate = date;
            _chart = chart;
            _dateResolutionService = dateResolutionService;
            _tradingRecordCache = tradingRecordCache;
        }
    }
}
