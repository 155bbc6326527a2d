/*
 * Indexes the configured tab features by name and checks them against the reports available in
 * ReportStates. Fetch exposes a feature as a plain Feature only when its dependent report, if it
 * names one, is available. UnavailableReportStates lists the dependent reports of enabled features
 * that are not available. Both read the same dictionary, built once in the constructor.
 */
using BelreVo.TaskPane.FuelService.Models;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class Features
    {
        /// <summary>
        /// Feature names used as lookup keys for Fetch; they must match the supplied features' Name
        /// exactly, including case.
        /// </summary>
        public const string MeetingsFeature = "Meetings";
        public const string EventCalSubscribeFeature = "EventCalSubscribe";

        public const string ManualParsingFeatureName = "Manual Parsing";
        public const string AutoParsingFeatureName = "Automatic Parsing";
        public const string NotificationIconFeatureName = "Notification Icon";
        public const string BounceBackFeatureName = "Bounce Back";
        public const string SharedCalendarSubscribeFeatureName = "Shared Calendar Subscription";

        private readonly IDictionary<string, OutlookMainTabFeature> _features;
        private readonly ReportStates _reportStates;

        public ISet<string> UnavailableReportStates
        {
            get
            {
                // Used only as a set of report names, so two enabled features needing the same
                // unavailable report "R" yield "R" once; disabled features and those without a
                // dependent report are skipped.
                IDictionary<string, bool> reportState = new Dictionary<string, bool>();
                foreach (var feature in _features!.Values)
                {
                    if (!feature.IsEnabled)
                    {
                        continue;
                    }

                    var depRep = feature.DependentReport;
                    if (string.IsNullOrEmpty(depRep))
                    {
                        continue;
                    }

                    if (!_reportStates.Contains(depRep) && !reportState.ContainsKey(depRep))
                    {
                        reportState.Add(depRep, true);
                    }
                }

                return new HashSet<string>(reportState.Keys);
            }
        }

        public Features(IEnumerable<OutlookMainTabFeature>? features, ReportStates reportStates)
        {
            _features = new Dictionary<string, OutlookMainTabFeature>();
            // Null input leaves no features; a repeated Name makes Dictionary.Add throw
            // ArgumentException.
            if (features != null)
            {
                foreach (var item in features)
                {
                    _features.Add(item.Name, item);
                }
            }

            _reportStates = reportStates;
        }

        private OutlookMainTabFeature? FetchOmtFeature(string featureName)
        {
            if (!_features.TryGetValue(featureName, out var res))
            {
                return null;
            }

            return res;
        }

        public Feature? Fetch(string featureName)
        {
            var res = FetchOmtFeature(featureName);
            if (res == null)
            {
                return null;
            }

            // A blank dependent report means no dependency. Otherwise the report must be in
            // ReportStates, or null is returned even for an enabled feature, so callers treat it
            // like an absent one. The result is a new copy, not the stored feature.
            return string.IsNullOrWhiteSpace(res.DependentReport) || _reportStates.Contains(res.DependentReport)
                ? new Feature { DependentReport = res.DependentReport, IsEnabled = res.IsEnabled}
                : null;
        }
    }
}
