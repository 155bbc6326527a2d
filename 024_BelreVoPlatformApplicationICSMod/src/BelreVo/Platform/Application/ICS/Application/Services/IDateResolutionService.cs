/*
 * Declares the service that resolves context-relative dates. A single date resolves either to
 * another ContextRelativeDate or to an absolute DateTime. A start and end pair resolves either to
 * period info for a given time zone or to a DateSpan. A date enum resolves to a string, and a
 * separate check compares a date against the latest one. Absolute resolution and the span between
 * dates come in both blocking and Task-returning forms, so callers can either block or await.
 */
using System;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.Services;
using log4net;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    public interface IDateResolutionService
    {
        Task<ContextRelativeDate> ResolveDateAsync(ContextRelativeDate contextRelativeDate);
        Task<DateTime> ResolveToAbsoluteDateTimeAsync(ContextRelativeDate toResolve);
        DateTime ResolveToAbsoluteDateTime(ContextRelativeDate toResolve);
        bool IsDateLaterThanOrEqualToLatest(ContextRelativeDate date);
        ResolvedPeriodInfo ResolvePeriodInfo(ContextRelativeDate start, ContextRelativeDate end,
            TimeZoneInfo timezone);
        DateSpan ResolveTimeBetweenDates(ContextRelativeDate start, ContextRelativeDate end);
        Task<DateSpan> ResolveTimeBetweenDatesAsync(ContextRelativeDate start, ContextRelativeDate end);
        string GetResolvedEconDate(ContextRelativeDateEnum dateEnum);
    }
}
