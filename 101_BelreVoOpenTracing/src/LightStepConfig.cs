using System;
using System.Collections.Generic;
using LightStep;
using LightStep.Collector;
using LightStep.Propagation;
using OpenTracing;
using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Connection settings for the LightStep collector; the internal constructor marks the config
    /// as invalid so Init skips building a tracer.
    /// </summary>
    public class LightStepConfig
    {
        internal LightStepConfig()
        {
            IsValidLsConfig = false;
        }

        /// <summary>
        /// The default access token is empty; Init passes it unchanged to WithToken.
        /// </summary>
        public static LightStepConfig CreateWithDefaults(
            string serviceName,
            string accessToken = "",
            string host = "lightstep-collector.example",
            int port = 80,
            bool usePlainText = true,
            IReadOnlyDictionary<string, object> tags = null)
        {
            return new LightStepConfig(serviceName, accessToken, host, port, usePlainText, tags);
        }

        public static LightStepConfig CreateDeveloperMode(string serviceName,
            IReadOnlyDictionary<string, object> tags = null)
        {
            // Local collector on port 8360 over plain text, with the literal token "developer".
            return new LightStepConfig(serviceName, "developer", "localhost", 8360, true, tags);
        }

        public LightStepConfig(
            string serviceName,
            string accessToken,
            string host,
            int port,
            bool usePlainText,
            IReadOnlyDictionary<string, object> tags = null)
        {
            ServiceName = serviceName;
            AccessToken = accessToken;
            Host = host;
            Port = port;
            UsePlainText = usePlainText;
            // Only the public constructor marks the config valid, so any config built through it
            // makes Init create a tracer.
            IsValidLsConfig = true;
            Tags = tags;
        }

        public bool IsValidLsConfig { get; }

        public string ServiceName { get; }

        public string AccessToken { get; }

        public string Host { get; }

        public int Port { get; }

        public bool UsePlainText { get; }

        /// <summary>
        /// Gets or sets the LightStep tracer options
        /// </summary>
        public Options LightStepOptions { get; set; }

        /// <summary>
        /// Gets or sets a time interval that determines when tracers should report to the satellite.
        /// </summary>
        public TimeSpan? ReportPeriod { get; set; }

        /// <summary>
        /// Gets or sets the number of spans that the tracer should accumulate before reporting to the satellite
        /// </summary>
        public int? ReportMaxSpans { get; set; }

        /// <summary>
        /// Gets or sets an instance of ISpanRecorder that should be used to report traces.
        /// This option should be used when there is a need to provide a custom instance of ISpanRecorder implementation
        /// Leave it null if LightStepSpanRecorder is wanted (Default)
        /// </summary>
        public ISpanRecorder SpanRecorder { get; set; }

        /// <summary>
        /// Gets or sets the Propagator instance to propagate context using tracer. Tracer will initiate context
        /// using given propagator.
        ///
        /// @see Propagators
        /// </summary>
        public IPropagator Propagator { get; set; }

        /// <summary>
        /// Extra tracer-wide tags; Init adds them after the component name, so a repeated key
        /// throws.
        /// </summary>
        public IReadOnlyDictionary<string, object> Tags { get; internal set; }

        /// <summary>
        /// If UseAssemblyVersionAsServiceVersion is true, we add a tag that preserves the entry assembly version for the service
        /// </summary>
        public bool UseAssemblyVersionAsServiceVersion { get; set; }
        #region Deprecated

        [Obsolete("LightStep constructor doesn't support overriding both ScopeManager & Propagator and we prefer to set the non-default HttpHeadersPropagator")]
        public IScopeManager ScopeManager { get; set; }

        [Obsolete("LightStep constructor doesn't support overriding both ILightStepHttpClient & Propagator and we prefer to set the non-default HttpHeadersPropagator")]
        public ILightStepHttpClient Client { get; set; }
        #endregion

        /// <summary>
        /// When set, Init calls it and stores the result in Client, which overwrites any Client set
        /// directly.
        /// </summary>
        public Func<Options, ILightStepHttpClient> HttpClientFactory { get; set; }
    }
}
