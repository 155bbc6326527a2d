using System;
using System.Collections.Generic;
using System.Net.Http;
using LightStep;
using LightStep.Collector;
using LightStep.Propagation;
using OpenTracing;
using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Top-level settings; the old flat properties only forward to LightStepConfig.
    /// </summary>
    public class OpenTracingConfig
    {
        /// <summary>
        /// Starts out as the invalid default, which leaves Init without a tracer unless a valid
        /// config replaces it.
        /// </summary>
        public readonly LightStepConfig LightStepConfig = new LightStepConfig();

        [Obsolete]
        public string ServiceName => LightStepConfig.ServiceName;

        [Obsolete]
        public string AccessToken => LightStepConfig.AccessToken;

        [Obsolete]
        public string Host => LightStepConfig.Host;

        [Obsolete]
        public int Port => LightStepConfig.Port;

        [Obsolete]
        public bool UsePlainText => LightStepConfig.UsePlainText;

        /// <summary>
        /// appends in relative path all IDs with a '/?' rather than '/304' etc
        /// </summary>
        public bool SanitizeUrl { get; set; }

        [Obsolete]
        public bool SanitizeIdsInUrl
        {
            get => SanitizeUrl;
            set => SanitizeUrl = value;
        }

        /// <summary>
        /// In addition to 'StripIdsInRelativePath', will also handle obfuscation in other part of URL
        /// such as Host, Query String etc.
        /// </summary>
        public Func<string, string> UrlSanitizer { get; set; } = BelreVo.OpenTracing.UrlSanitizer.StripIdsInRelativePath;

        /// <summary>
        /// Converts the full filepath of .NET source file (on developer's box) to one more relative to solution and excludes
        /// .cs extension and replaces '/' with '.'.
        /// </summary>
        public Func<string, string> SanitizeCallerFile { get; set; } = CallerTagsHandler.DefaultSanitizeCallerFile;

        [Obsolete]
        public Func<string, string> UrlIdsSanitizer
        {
            get => UrlSanitizer;
            set => UrlSanitizer = value;
        }

        [Obsolete]
        public Action<ISpan, HttpResponseMessage> ParseHttpResponseMessage { get; set; }

        #region LightStep options

        /// <summary>
        /// Gets or sets the LightStep tracer options
        /// </summary>
        [Obsolete]
        public Options LightStepOptions
        {
            get => LightStepConfig.LightStepOptions;
            set => LightStepConfig.LightStepOptions = value;
        }

        /// <summary>
        /// Gets or sets a time interval that determines when tracers should report to the satellite.
        /// </summary>
        [Obsolete]
        public TimeSpan? ReportPeriod
        {
            get => LightStepConfig.ReportPeriod;
            set => LightStepConfig.ReportPeriod = value;
        }

        /// <summary>
        /// Gets or sets the number of spans that the tracer should accumulate before reporting to the satellite
        /// </summary>
        [Obsolete]
        public int? ReportMaxSpans
        {
            get => LightStepConfig.ReportMaxSpans;
            set => LightStepConfig.ReportMaxSpans = value;
        }

        /// <summary>
        /// Gets or sets an instance of ISpanRecorder that should be used to report traces.
        /// This option should be used when there is a need to provide a custom instance of ISpanRecorder implementation
        /// Leave it null if LightStepSpanRecorder is wanted (Default)
        /// </summary>
        [Obsolete]
        public ISpanRecorder SpanRecorder
        {
            get => LightStepConfig.SpanRecorder;
            set => LightStepConfig.SpanRecorder = value;
        }

        /// <summary>
        /// Gets or sets the Propagator instance to propagate context using tracer. Tracer will initiate context
        /// using given propagator.
        ///
        /// @see Propagators
        /// </summary>
        [Obsolete]
        public IPropagator Propagator
        {
            get => LightStepConfig.Propagator;
            set => LightStepConfig.Propagator = value;
        }

        [Obsolete]
        public IReadOnlyDictionary<string, object> Tags => LightStepConfig.Tags;

        #endregion LightStep options

        /// <summary>
        /// Read each time an exception is logged, so changing it takes effect straight away.
        /// </summary>
        public bool ExcludeStackTraceInLogs { get; set; }

        /// <summary>
        /// Used for the static default Config before Init runs, so code reading Config never sees
        /// null.
        /// </summary>
        internal OpenTracingConfig()
        {
            // defaults in case there is no explicit config (eg: unit tester framework)
        }

        [Obsolete("Use constructor with LightStepConfig instead", false)]
        public OpenTracingConfig(
            string serviceName,
            string accessToken,
            string host,
            int port,
            bool usePlainText = true,
            IReadOnlyDictionary<string, object> tags = null)
            : this(new LightStepConfig(serviceName, accessToken, host, port, usePlainText, tags), null)
        {
        }

        /// <summary>
        /// A null lightStepConfig keeps the invalid default. Non-null tags replace the config's own
        /// Tags rather than merging with them.
        /// </summary>
        public OpenTracingConfig(LightStepConfig lightStepConfig, IReadOnlyDictionary<string, object> tags = null)
        {
            if (lightStepConfig != null)
            {
                LightStepConfig = lightStepConfig;
            }

            if (tags != null)
            {
                LightStepConfig.Tags = tags;
            }
        }
    }
}
