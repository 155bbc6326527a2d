/*
 * Sets up tracing through LightStep and OpenTracing, and adds span helpers for tagging and marking
 * cancellation. InitLightStep configures the tracer once, guarded by a static flag and a settings
 * switch. SendTelemetry calls OpenTracingSetup.Cleanup only after that setup has succeeded. The
 * extension methods build client spans, add table tags from CydaDexTags and mark spans canceled.
 */
using BelreVo.OpenTracing;
using BelreVo.Utilities.Atlas;
using OpenTracing;
using OpenTracing.Tag;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    using System;

    public static class Tracing
    {
        private static bool _isInitialized;

        private const string AtlasLightStepServiceName = "AtlasTracingFromPC";

        private const string CanceledValue = "canceled";

        /// <summary>
        /// The flag is set only after Init returns. Any failure is logged and leaves the flag
        /// false, so a later call tries again.
        /// </summary>
        public static void InitLightStep()
        {
            try
            {
                if (_isInitialized || Settings.DisableLightStep)
                {
                    return;
                }
            
                var lightStepConfig = LightStepConfig.CreateWithDefaults(
                    AtlasLightStepServiceName,
                    "",
                    "lightstep-collector.example",
                    80,
                    true);

                lightStepConfig.HttpClientFactory = DataServiceLightStepHttpClient.FromOptions;
                // The report period is infinite, so no reporting interval is set here.
                lightStepConfig.ReportPeriod = System.Threading.Timeout.InfiniteTimeSpan;

                var openTracingConfig = new OpenTracingConfig(lightStepConfig);
                OpenTracingSetup.Init(openTracingConfig, false);
                _isInitialized = true;
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        public static void SendTelemetry()
        {
            try
            {
                if (_isInitialized)
                {
                    OpenTracingSetup.Cleanup();
                }
            }
            catch
            {
                // this is a network call and can fail if not connected to the network
            }
        }

        public static ISpanBuilder InitClientSpan(this string spanName)
        {
            return OtExtensions.InitSpan(spanName).WithTag(Tags.SpanKind, Tags.SpanKindClient);
        }

        /// <summary>
        /// The table number tag is added only when a value is given; the table ID tag is always
        /// added, taken from table.Tag.
        /// </summary>
        public static ISpanBuilder ForTable(this ISpanBuilder builder, CydaDexFormula table,
            int? tableNumber = null)
        {
            if (tableNumber.HasValue)
            {
                builder = builder.WithTag(CydaDexTags.TableNumber, tableNumber.Value);
            }

            return builder.WithTag(CydaDexTags.TableId, table.Tag);
        }

        /// <summary>
        /// Records cancellation in two ways: a log event whose value is "canceled" and a boolean
        /// tag with that same name.
        /// </summary>
        public static void SetCanceled(this ISpan span)
        {
            span.Log(new System.Collections.Generic.Dictionary<string, object>
            {
                ["event"] = CanceledValue
            });

            span.SetTag(CanceledValue, true);
        }

        public static class CydaDexTags
        {
            // All fendemex logs and traces should include the following tags where defined:
            public const string TableId = "cydadex.table_id";
            public const string RefreshId = "cydadex.refresh_id";
            /// <summary>
            /// An IntTag rather than a string key, so ForTable can pass an int value with it.
            /// </summary>
            public static IntTag TableNumber = new IntTag("cydadex.table_number");
            public const string WorkbookId = "cydadex.workbook_id";
            public const string UserName = "cydadex.user";
            public const string Serial = "cydadex.serial";
            public const string FendemexVersion = "cydadex.fendemex_version";
            public const string OperationId = "cydadex.operation_id";
            /// <summary>
            /// The same string as CanceledValue, which SetCanceled uses.
            /// </summary>
            public const string Canceled = "canceled";
        }
    }
}
