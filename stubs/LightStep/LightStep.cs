// Stand-in for the LightStep tracer, which no registry serves: the members that BelreVo.OpenTracing
// calls, written from those calls. Finished spans go to the span recorder; Flush (and a full
// buffer, and the report period) reports them to the collector client. The default client sends
// nothing over the network: the stand-in collector (LightStep.Collector.LocalCollector) records
// the reports in this process. The report sent is the collector's ReportRequest (Collector.cs,
// generated from the stand-in's collector.proto).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using LightStep.Collector;
using LightStep.Propagation;
using OpenTracing;
using OpenTracing.Propagation;
using OpenTracing.Tag;

namespace LightStep
{
    public static class LightStepConstants
    {
        public const string ComponentNameKey = "lightstep.component_name";
        public const string SatelliteReportPath = "api/v2/reports";
    }

    public sealed class SatelliteOptions
    {
        public SatelliteOptions(string host, int port, bool usePlainText)
        {
            SatelliteHost = host;
            SatellitePort = port;
            UsePlainText = usePlainText;
        }

        public string SatelliteHost { get; }
        public int SatellitePort { get; }
        public bool UsePlainText { get; }
        public bool UsePlaintext => UsePlainText;
    }

    /// <summary>How a report is encoded: protobuf's binary form or its JSON.</summary>
    [Flags]
    public enum TransportOptions
    {
        BinaryProto = 1,
        JsonProto = 2,
    }

    public sealed class Options
    {
        public Options(string token)
        {
            AccessToken = token;
        }

        public string AccessToken { get; private set; }
        /// <summary>
        /// Satellite stays null until WithSatellite sets it, so the default collector client
        /// records reports under an empty satellite name; the LightStep library's Options instead
        /// starts with its public collector on port 443.
        /// </summary>
        public SatelliteOptions Satellite { get; private set; }
        /// <summary>
        /// Tags start empty in this stub, while the library's Options starts with its own default
        /// tags, such as the tracer's platform and version; this stub never adds those.
        /// </summary>
        public IDictionary<string, object> Tags { get; private set; } = new Dictionary<string, object>();
        public int MaxBufferedSpans { get; private set; } = 1000;
        public TimeSpan ReportPeriod { get; private set; } = TimeSpan.FromSeconds(5);
        public TimeSpan ReportTimeout { get; private set; } = TimeSpan.FromSeconds(30);
        public TransportOptions Transport { get; private set; } = TransportOptions.BinaryProto;

        public Options WithToken(string token) { AccessToken = token; return this; }
        public Options WithSatellite(SatelliteOptions satellite) { Satellite = satellite; return this; }
        public Options WithTags(IDictionary<string, object> tags) { Tags = tags; return this; }
        public Options WithMaxBufferedSpans(int count) { MaxBufferedSpans = count; return this; }
        public Options WithReportPeriod(TimeSpan period) { ReportPeriod = period; return this; }
    }

    /// <summary>
    /// A finished span as it is reported.
    /// </summary>
    public sealed class SpanData
    {
        public string OperationName { get; internal set; }
        public string TraceId { get; internal set; }
        public string SpanId { get; internal set; }
        public string ParentSpanId { get; internal set; }
        public DateTimeOffset StartTimestamp { get; internal set; }
        public TimeSpan Duration { get; internal set; }
        public IDictionary<string, object> Tags { get; } = new Dictionary<string, object>();
        public IList<KeyValuePair<string, object>> Logs { get; } = new List<KeyValuePair<string, object>>();
    }

    public interface ISpanRecorder
    {
        void RecordSpan(SpanData span);

        /// <summary>
        /// Hands over the recorded spans and clears the buffer.
        /// </summary>
        IList<SpanData> TakeSpans();
    }

    public sealed class LightStepSpanRecorder : ISpanRecorder
    {
        private readonly List<SpanData> _spans = new List<SpanData>();

        public void RecordSpan(SpanData span)
        {
            lock (_spans) _spans.Add(span);
        }

        public IList<SpanData> TakeSpans()
        {
            lock (_spans)
            {
                var spans = _spans.ToList();
                _spans.Clear();
                return spans;
            }
        }
    }

    internal sealed class SpanContext : ISpanContext
    {
        public SpanContext(string traceId, string spanId)
        {
            TraceId = traceId;
            SpanId = spanId;
        }

        public string TraceId { get; }
        public string SpanId { get; }

        internal static string NewId() => ((ulong)BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0)).ToString("x");
    }

    public sealed class Tracer : ITracer, IScopeManager
    {
        private readonly Options _options;
        private readonly ISpanRecorder _recorder;
        private readonly IPropagator _propagator;
        private readonly ILightStepHttpClient _client;
        private readonly IScopeManager _scopeManager;
        private readonly AsyncLocal<Scope> _active = new AsyncLocal<Scope>();
        private readonly Timer _reportTimer;

        public Tracer(Options options, ISpanRecorder spanRecorder, IPropagator propagator)
            : this(options, spanRecorder, propagator, null, null) { }

        public Tracer(Options options, IScopeManager scopeManager)
            : this(options, null, null, null, scopeManager) { }

        public Tracer(Options options, ISpanRecorder spanRecorder, ILightStepHttpClient client)
            : this(options, spanRecorder, null, client, null) { }

        private Tracer(Options options, ISpanRecorder recorder, IPropagator propagator, ILightStepHttpClient client, IScopeManager scopeManager)
        {
            _options = options;
            _recorder = recorder ?? new LightStepSpanRecorder();
            _propagator = propagator ?? Propagators.HttpHeadersPropagator;
            _client = client ?? new LightStepHttpClient(options);
            _scopeManager = scopeManager ?? this;
            _reportTimer = new Timer(_ => Flush(), null, options.ReportPeriod, options.ReportPeriod);
        }

        public IScopeManager ScopeManager => _scopeManager;

        public ISpan ActiveSpan => _scopeManager.Active?.Span;

        public ISpanBuilder BuildSpan(string operationName) => new SpanBuilder(this, operationName);

        public void Inject<TCarrier>(ISpanContext spanContext, IFormat<TCarrier> format, TCarrier carrier)
        {
            _propagator.Inject(spanContext, format, carrier);
        }

        public ISpanContext Extract<TCarrier>(IFormat<TCarrier> format, TCarrier carrier)
        {
            return _propagator.Extract(format, carrier);
        }

        /// <summary>
        /// Reports every finished span not reported yet.
        /// </summary>
        public void Flush()
        {
            var report = _client.Translate(_recorder);
            if (report.Spans.Count == 0)
                return;
            try
            {
                _client.SendReport(report).Wait();
            }
            catch (Exception)
            {
                // A report the collector did not take is dropped, as the tracer drops it.
            }
        }

        IScope IScopeManager.Active => _active.Value;

        IScope IScopeManager.Activate(ISpan span, bool finishSpanOnDispose)
        {
            var scope = new Scope(this, span, finishSpanOnDispose, _active.Value);
            _active.Value = scope;
            return scope;
        }

        internal void Finished(Span span)
        {
            _recorder.RecordSpan(span.Data);
            if (_recorder is LightStepSpanRecorder && ++_finishedSinceReport >= _options.MaxBufferedSpans)
            {
                _finishedSinceReport = 0;
                Flush();
            }
        }

        private int _finishedSinceReport;

        private sealed class Scope : IScope
        {
            private readonly Tracer _tracer;
            private readonly bool _finishSpanOnDispose;
            private readonly Scope _previous;

            public Scope(Tracer tracer, ISpan span, bool finishSpanOnDispose, Scope previous)
            {
                _tracer = tracer;
                Span = span;
                _finishSpanOnDispose = finishSpanOnDispose;
                _previous = previous;
            }

            public ISpan Span { get; }

            public void Dispose()
            {
                if (_finishSpanOnDispose)
                    Span.Finish();
                if (_tracer._active.Value == this)
                    _tracer._active.Value = _previous;
            }
        }

        private sealed class SpanBuilder : ISpanBuilder
        {
            private readonly Tracer _tracer;
            private readonly string _operationName;
            private readonly Dictionary<string, object> _tags = new Dictionary<string, object>();
            private ISpanContext _parent;
            private bool _ignoreActiveSpan;

            public SpanBuilder(Tracer tracer, string operationName)
            {
                _tracer = tracer;
                _operationName = operationName;
            }

            public ISpanBuilder AsChildOf(ISpanContext parent) { _parent = parent; return this; }
            public ISpanBuilder AsChildOf(ISpan parent) => AsChildOf(parent?.Context);
            public ISpanBuilder IgnoreActiveSpan() { _ignoreActiveSpan = true; return this; }
            public ISpanBuilder WithTag(string key, string value) { _tags[key] = value; return this; }
            public ISpanBuilder WithTag(string key, bool value) { _tags[key] = value; return this; }
            public ISpanBuilder WithTag(string key, int value) { _tags[key] = value; return this; }
            public ISpanBuilder WithTag(string key, double value) { _tags[key] = value; return this; }
            public ISpanBuilder WithTag(BooleanTag tag, bool value) => WithTag(tag.Key, value);
            public ISpanBuilder WithTag(IntOrStringTag tag, string value) => WithTag(tag.Key, value);
            public ISpanBuilder WithTag(IntTag tag, int value) => WithTag(tag.Key, value);
            public ISpanBuilder WithTag(StringTag tag, string value) => WithTag(tag.Key, value);

            public IScope StartActive() => _tracer.ScopeManager.Activate(Start(), true);

            public ISpan Start()
            {
                var parent = _parent ?? (_ignoreActiveSpan ? null : _tracer.ActiveSpan?.Context);
                var span = new Span(_tracer, _operationName, parent);
                foreach (var tag in _tracer._options.Tags)
                    span.Data.Tags[tag.Key] = tag.Value;
                foreach (var tag in _tags)
                    span.Data.Tags[tag.Key] = tag.Value;
                return span;
            }
        }

        internal sealed class Span : ISpan
        {
            private readonly Tracer _tracer;
            private readonly System.Diagnostics.Stopwatch _clock = System.Diagnostics.Stopwatch.StartNew();
            private int _finished;

            public Span(Tracer tracer, string operationName, ISpanContext parent)
            {
                _tracer = tracer;
                Context = new SpanContext(parent?.TraceId ?? SpanContext.NewId(), SpanContext.NewId());
                Data = new SpanData
                {
                    OperationName = operationName,
                    TraceId = Context.TraceId,
                    SpanId = Context.SpanId,
                    ParentSpanId = parent?.SpanId,
                    StartTimestamp = DateTimeOffset.UtcNow
                };
            }

            public SpanData Data { get; }
            public ISpanContext Context { get; }

            public ISpan SetTag(string key, string value) { Data.Tags[key] = value; return this; }
            public ISpan SetTag(string key, bool value) { Data.Tags[key] = value; return this; }
            public ISpan SetTag(string key, int value) { Data.Tags[key] = value; return this; }
            public ISpan SetTag(string key, double value) { Data.Tags[key] = value; return this; }
            public ISpan SetTag(BooleanTag tag, bool value) => SetTag(tag.Key, value);
            public ISpan SetTag(IntOrStringTag tag, string value) => SetTag(tag.Key, value);
            public ISpan SetTag(IntTag tag, int value) => SetTag(tag.Key, value);
            public ISpan SetTag(StringTag tag, string value) => SetTag(tag.Key, value);

            public ISpan Log(IEnumerable<KeyValuePair<string, object>> fields)
            {
                foreach (var field in fields)
                    Data.Logs.Add(field);
                return this;
            }

            public ISpan Log(string @event) => Log(new[] { new KeyValuePair<string, object>("event", @event) });

            public ISpan SetOperationName(string operationName) { Data.OperationName = operationName; return this; }

            /// <summary>
            /// Only the first Finish records the span.
            /// </summary>
            public void Finish()
            {
                if (Interlocked.Exchange(ref _finished, 1) != 0)
                    return;
                Data.Duration = _clock.Elapsed;
                _tracer.Finished(this);
            }
        }
    }
}

namespace LightStep.Propagation
{
    public interface IPropagator
    {
        void Inject<TCarrier>(ISpanContext context, IFormat<TCarrier> format, TCarrier carrier);
        ISpanContext Extract<TCarrier>(IFormat<TCarrier> format, TCarrier carrier);
    }

    public static class Propagators
    {
        public static readonly IPropagator HttpHeadersPropagator = new HttpHeaders();

        /// <summary>
        /// Carries the trace and span ids in the ot-tracer-* headers of a text map.
        /// </summary>
        private sealed class HttpHeaders : IPropagator
        {
            private const string TraceIdHeader = "ot-tracer-traceid";
            private const string SpanIdHeader = "ot-tracer-spanid";
            private const string SampledHeader = "ot-tracer-sampled";

            public void Inject<TCarrier>(ISpanContext context, IFormat<TCarrier> format, TCarrier carrier)
            {
                if (context == null || !(carrier is ITextMap map))
                    return;
                map.Set(TraceIdHeader, context.TraceId);
                map.Set(SpanIdHeader, context.SpanId);
                map.Set(SampledHeader, "true");
            }

            public ISpanContext Extract<TCarrier>(IFormat<TCarrier> format, TCarrier carrier)
            {
                if (!(carrier is ITextMap map))
                    return null;
                string traceId = null, spanId = null;
                foreach (var entry in map)
                {
                    if (string.Equals(entry.Key, TraceIdHeader, StringComparison.OrdinalIgnoreCase)) traceId = entry.Value;
                    if (string.Equals(entry.Key, SpanIdHeader, StringComparison.OrdinalIgnoreCase)) spanId = entry.Value;
                }
                return traceId != null && spanId != null ? new SpanContext(traceId, spanId) : null;
            }
        }
    }
}

namespace LightStep.Collector
{
    public interface ILightStepHttpClient
    {
        Task<ReportResponse> SendReport(ReportRequest report);

        /// <summary>Takes the recorded spans into a report.</summary>
        ReportRequest Translate(ISpanRecorder spanBuffer);
    }

    /// <summary>
    /// The stand-in collector: reports are recorded in this process, under the satellite they were
    /// meant for.
    /// </summary>
    public static class LocalCollector
    {
        private static readonly List<KeyValuePair<string, SpanData>> _reported = new List<KeyValuePair<string, SpanData>>();

        /// <summary>
        /// Every span reported so far, with its satellite as "host:port".
        /// </summary>
        public static IList<KeyValuePair<string, SpanData>> Reported
        {
            get { lock (_reported) return _reported.ToList(); }
        }

        internal static void Record(string satellite, IEnumerable<SpanData> spans)
        {
            lock (_reported)
                _reported.AddRange(spans.Select(s => new KeyValuePair<string, SpanData>(satellite, s)));
        }
    }

    /// <summary>
    /// The collector client: a report carries the spans taken from the recorder; the stand-in
    /// collector (LocalCollector) records them under the satellite they were meant for.
    /// </summary>
    public class LightStepHttpClient : ILightStepHttpClient
    {
        private readonly Options _options;
        private readonly string _satellite;

        public LightStepHttpClient(string url, Options options)
        {
            _options = options;
            var uri = new Uri(url);
            _satellite = uri.Host + ":" + uri.Port;
        }

        internal LightStepHttpClient(Options options)
        {
            _options = options;
            var satellite = options.Satellite;
            _satellite = satellite == null ? "" : satellite.SatelliteHost + ":" + satellite.SatellitePort;
        }

        public ReportRequest Translate(ISpanRecorder spanBuffer)
        {
            var spans = spanBuffer.TakeSpans();
            var report = new ReportRequest { Auth = new Auth { AccessToken = _options.AccessToken ?? "" }, SpanData = spans };
            report.Spans.AddRange(spans.Select(span =>
            {
                var translated = new Collector.Span
                {
                    OperationName = span.OperationName ?? "",
                    TraceId = span.TraceId ?? "",
                    SpanId = span.SpanId ?? "",
                    ParentSpanId = span.ParentSpanId ?? "",
                    StartTimestamp = Google.Protobuf.WellKnownTypes.Timestamp.FromDateTimeOffset(span.StartTimestamp),
                    DurationMicros = (ulong)(span.Duration.Ticks / 10),
                };
                translated.Tags.AddRange(span.Tags.Select(tag => new KeyValue { Key = tag.Key, Value = Convert.ToString(tag.Value) ?? "" }));
                translated.Logs.AddRange(span.Logs.Select(log => new KeyValue { Key = log.Key, Value = Convert.ToString(log.Value) ?? "" }));
                return translated;
            }));
            return report;
        }

        public virtual Task<ReportResponse> SendReport(ReportRequest report)
        {
            LocalCollector.Record(_satellite, report.SpanData ?? new List<SpanData>());
            return Task.FromResult(new ReportResponse());
        }
    }
}

namespace LightStep.Collector
{
    public sealed partial class ReportRequest
    {
        /// <summary>The spans the report was made of, as the tracer recorded them.</summary>
        internal IList<SpanData> SpanData { get; set; }
    }
}
