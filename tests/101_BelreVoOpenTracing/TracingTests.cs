/*
 * A static constructor initialises tracing for the process under a service name unique to this
 * run. Each test runs work under ExecuteWithTrace or a span from InitSpan and captures the trace
 * id from inside the work. Reported then calls Cleanup and filters everything LocalCollector has
 * recorded down to that trace id, so spans from other tests are ignored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OpenTracing;
using LightStep;
using LightStep.Collector;
using OpenTracing.Util;
using Xunit;

namespace BelreVo.OpenTracing.Tests
{
    /// <summary>
    /// The tracer is set up once a process; its spans go to the stand-in collector, which records
    /// them in this process.
    /// </summary>
    public class TracingTests
    {
        /// <summary>
        /// A fresh Guid in "N" form makes the component tag identify this run's spans.
        /// </summary>
        private static readonly string Service = "tests-" + Guid.NewGuid().ToString("N");

        static TracingTests()
        {
            // SanitizeUrl is on, which the first test relies on: its URL ".../api/items/304?x=1"
            // with method "get" is expected to become the operation "GET /api/items/{}".
            OpenTracingSetup.Init(new OpenTracingConfig(LightStepConfig.CreateDeveloperMode(Service)) { SanitizeUrl = true }, ignoreDuplicateCalls: true);
        }

        private static List<SpanData> Reported(string traceId)
        {
            // Cleanup runs before the collector is read; the assertions need the finished spans to
            // be there by then.
            OpenTracingSetup.Cleanup();
            return LocalCollector.Reported.Where(r => r.Value.TraceId == traceId).Select(r => r.Value).ToList();
        }

        [Fact]
        public void TracedCallsAreFinishedAndReportedToTheCollector()
        {
            string traceId = null;
            Dictionary<string, string> headers = null;

            // The lambda's return value 42 is expected to come back unchanged.
            var result = ExecuteWithTrace.Execute(new Uri("https://data.example/api/items/304?x=1"), "get", () =>
            {
                traceId = GlobalTracer.Instance.ActiveSpan.Context.TraceId;
                // The generated headers carry the active trace id under ot-tracer-traceid.
                headers = OtExtensions.GenerateOpenTracingHeaders();
                GlobalTracer.Instance.ExecuteWithScope(() => 1, "inner");
                return 42;
            });

            Assert.Equal(42, result);
            Assert.Equal(traceId, headers["ot-tracer-traceid"]);
            var spans = Reported(traceId);
            var outer = Assert.Single(spans, s => s.OperationName == "GET /api/items/{}");
            var inner = Assert.Single(spans, s => s.OperationName == "inner");
            // The inner span, started while the outer one is active, must be its child.
            Assert.Equal(outer.SpanId, inner.ParentSpanId);
            Assert.Equal("client", outer.Tags["span.kind"]);
            Assert.Equal("data.example", outer.Tags["peer.hostname"]);
            Assert.Equal(Service, outer.Tags[LightStepConstants.ComponentNameKey]);
            // The collector keys each report by endpoint; the outer span must be among those for
            // localhost:8360.
            Assert.Contains(LocalCollector.Reported, r => r.Key == "localhost:8360" && r.Value == outer);
        }

        [Fact]
        public void AFailureIsLoggedOnTheSpanAndRethrown()
        {
            string traceId = null;

            // The exception thrown inside the work must reach the caller, and the span must still
            // be reported.
            Assert.Throws<InvalidOperationException>(() => "failing work".InitSpan().ExecuteWithoutScope(span =>
            {
                traceId = span.Context.TraceId;
                throw new InvalidOperationException("no data");
            }));

            var span = Assert.Single(Reported(traceId));
            // The span is expected to carry the error tag and a log entry holding the exception
            // message.
            Assert.Equal(true, span.Tags["error"]);
            Assert.Contains(span.Logs, l => Equals(l.Value, "no data"));
        }
    }
}
