/*
 * Performs one-time, process-wide tracing setup. Init stores the supplied config globally; if the
 * config has a valid LightStep section, it builds tracer options from it: satellite address,
 * token, service name and extra tags, buffering and reporting limits. It then creates a LightStep
 * tracer and registers it as the OpenTracing global tracer. A lock and a flag let Init run only
 * once; a repeat call either returns or throws. Without a valid LightStep section the config is
 * still stored, but no tracer is registered, and Cleanup then flushes nothing.
 */
using System;
using System.Reflection;
using LightStep;
using LightStep.Propagation;
using OpenTracing.Util;

namespace BelreVo.OpenTracing
{
    public static class OpenTracingSetup
    {
        /// <summary>
        /// Assigned only by an Init call whose config has a valid LightStep section; otherwise it
        /// stays null.
        /// </summary>
        private static Tracer _tracer;

        // initialized to keep code paths consistent in case of no initialization
        public static OpenTracingConfig Config { get; private set; } = new OpenTracingConfig();

        /// <summary>
        /// This is to be used by OpenTracingSetup test manager only
        /// </summary>
        /// <param name="config"></param>
        internal static void SetConfigForTest(OpenTracingConfig config)
        {
            // Only the named test framework assembly may swap the config; any other caller gets
            // InvalidOperationException.
            if (Assembly.GetCallingAssembly().GetName().Name != "BelreVo.OpenTracing.UnitTester.Framework")
                throw new InvalidOperationException("This function is not supported for non-test usage");

            Config = config;
        }

        private static readonly object LockObject = new object();

        private static bool _isInitialised = false;

        /// <summary>
        /// Init to be called on BeginRequest(for .NET web applications)->Application start typically.
        /// If ignoreDuplicateCalls is not true an exception is thrown if Init is called twice
        /// </summary>
        public static void Init(OpenTracingConfig config, bool ignoreDuplicateCalls = false)
        {
            // Checked before the lock is taken, so a null config never marks setup as done.
            if (config == null)
            {
                throw new ArgumentNullException("config");
            }

            lock (LockObject)
            {
                if (_isInitialised)
                {
                    if (ignoreDuplicateCalls)
                    {
                        return;
                    }

                    throw new NotSupportedException("Cannot call Init multiple times");
                }

                // Set before the LightStep checks below, so a config without a valid LightStep
                // section still counts as the single Init call.
                _isInitialised = true;

                Config = config;

                var lsConfig = Config.LightStepConfig;

                if (lsConfig == null || !lsConfig.IsValidLsConfig)
                {
                    // no external tracer appears to be configured, so we will create this at time of invocation using LSConfig
                    return;
                }

                // Setup configuration:
                var satelliteOptions = new SatelliteOptions(lsConfig.Host, lsConfig.Port, lsConfig.UsePlainText);

                // The service name goes under the component-name key. Dictionary.Add throws
                // ArgumentException on a duplicate key, so a custom tag that reuses this key or
                // the service-version key makes Init throw after the flag is already set.
                var tags = new System.Collections.Generic.Dictionary<string, object>()
                {
                    { LightStepConstants.ComponentNameKey, lsConfig.ServiceName}
                };

                if (lsConfig.UseAssemblyVersionAsServiceVersion)
                {
                    // GetEntryAssembly can return null, for example when called from an unmanaged
                    // host; in that case no version tag is added.
                    var callingAssemblyVersion = Assembly.GetEntryAssembly()?.GetName().Version.ToString();
                    if (callingAssemblyVersion != null)
                    {
                        tags.Add(FdsTags.ServiceVersion.Key, callingAssemblyVersion);
                    }
                }

                if (lsConfig.Tags != null) {
                    foreach (var kvp in lsConfig.Tags)
                    {
                        tags.Add(kvp.Key, kvp.Value);
                    }
                }

                // Caller-supplied LightStep options are the base when present; the token,
                // satellite and tags from this config are then applied on top of them.
                var tracerOptions = (lsConfig.LightStepOptions ?? new Options(""))
                    .WithToken(lsConfig.AccessToken)
                    .WithSatellite(satelliteOptions)
                    .WithTags(tags);

                // Each limit is applied only when it is set; an unset limit keeps the options' own
                // default.
                if (lsConfig.ReportMaxSpans != null)
                {
                    tracerOptions.WithMaxBufferedSpans((int)lsConfig.ReportMaxSpans);
                }

                if (lsConfig.ReportPeriod != null)
                {
                    tracerOptions.WithReportPeriod((TimeSpan)lsConfig.ReportPeriod);
                }

                if (lsConfig.HttpClientFactory != null)
                {
                    // When a factory is given, it builds the HTTP client from the finished options
                    // and stores it on the config, which sends GenerateLightStepTracer down its
                    // client branch.
                    lsConfig.Client = lsConfig.HttpClientFactory.Invoke(tracerOptions);
                }

                _tracer = GenerateLightStepTracer(lsConfig, tracerOptions);

                GlobalTracer.Register(_tracer);
            }
        }

        /// <summary>
        /// Chooses a Tracer constructor from which overrides are set, checked in this order. With
        /// none set, it uses the default recorder and the HTTP-headers propagator. A scope manager
        /// must be the only override. A client and a propagator cannot both be set. A client is
        /// paired with the given or default recorder. Otherwise the given or default recorder and
        /// propagator are used; for example, only SpanRecorder set falls through to the last branch
        /// with the HTTP-headers propagator.
        /// </summary>
        private static Tracer GenerateLightStepTracer(LightStepConfig lsConfig, Options tracerOptions)
        {
            if (lsConfig.Client == null
                && lsConfig.Propagator == null
                && lsConfig.SpanRecorder == null
                && lsConfig.ScopeManager == null)
            {
                return new Tracer(
                    tracerOptions,
                    new LightStepSpanRecorder(),
                    Propagators.HttpHeadersPropagator);
            }

            if (lsConfig.ScopeManager != null)
            {
                if (lsConfig.Propagator != null
                    || lsConfig.SpanRecorder != null
                    || lsConfig.Client != null)
                {
                    throw new NotSupportedException("LightStep tracer constructor does not support using custom ScopeManager if any of Propagator, SpanRecorder or Client are also used");
                }

                return new Tracer(tracerOptions, lsConfig.ScopeManager);
            }

            if (lsConfig.Client != null && lsConfig.Propagator != null)
            {
                throw new NotSupportedException("LightStep tracer constructor does not both Client & Propagator being passed in");
            }

            if (lsConfig.Client != null)
            {
                return new Tracer(
                    tracerOptions,
                    lsConfig.SpanRecorder ?? new LightStepSpanRecorder(), // defaults to LS recorder
                    lsConfig.Client);
            }

            return new Tracer(
                tracerOptions,
                lsConfig.SpanRecorder ?? new LightStepSpanRecorder(),
                lsConfig.Propagator ?? Propagators.HttpHeadersPropagator);
        }

        /// <summary>
        /// Cleanup to be called on EndRequest (for .NET web applications)
        /// </summary>
        public static void Cleanup()
        {
            // Null-conditional, so Cleanup does nothing when Init registered no tracer.
            _tracer?.Flush();
        }
    }
}
