// Stand-in for the OpenTracing API, which no registry serves: the members that BelreVo.OpenTracing
// calls, written from those calls. A tracer (LightStep's, or the no-op one) implements them.
using System;
using System.Collections.Generic;
using OpenTracing.Propagation;
using OpenTracing.Tag;

namespace OpenTracing
{
    public interface ISpanContext
    {
        string TraceId { get; }
        string SpanId { get; }
    }

    public interface ISpan
    {
        ISpanContext Context { get; }
        ISpan SetTag(string key, string value);
        ISpan SetTag(string key, bool value);
        ISpan SetTag(string key, int value);
        ISpan SetTag(string key, double value);
        ISpan SetTag(BooleanTag tag, bool value);
        ISpan SetTag(IntOrStringTag tag, string value);
        ISpan SetTag(IntTag tag, int value);
        ISpan SetTag(StringTag tag, string value);
        ISpan Log(IEnumerable<KeyValuePair<string, object>> fields);
        ISpan Log(string @event);
        ISpan SetOperationName(string operationName);
        void Finish();
    }

    public interface IScope : IDisposable
    {
        ISpan Span { get; }
    }

    public interface IScopeManager
    {
        IScope Active { get; }
        IScope Activate(ISpan span, bool finishSpanOnDispose);
    }

    public interface ISpanBuilder
    {
        ISpanBuilder AsChildOf(ISpanContext parent);
        /// <summary>A child of the span (of its context; none: a root).</summary>
        ISpanBuilder AsChildOf(ISpan parent);
        ISpanBuilder IgnoreActiveSpan();
        ISpanBuilder WithTag(string key, string value);
        ISpanBuilder WithTag(string key, bool value);
        ISpanBuilder WithTag(string key, int value);
        ISpanBuilder WithTag(string key, double value);
        ISpanBuilder WithTag(BooleanTag tag, bool value);
        ISpanBuilder WithTag(IntOrStringTag tag, string value);
        ISpanBuilder WithTag(IntTag tag, int value);
        ISpanBuilder WithTag(StringTag tag, string value);
        IScope StartActive();
        ISpan Start();
    }

    public interface ITracer
    {
        IScopeManager ScopeManager { get; }
        ISpan ActiveSpan { get; }
        ISpanBuilder BuildSpan(string operationName);
        void Inject<TCarrier>(ISpanContext spanContext, IFormat<TCarrier> format, TCarrier carrier);
        ISpanContext Extract<TCarrier>(IFormat<TCarrier> format, TCarrier carrier);
    }
}

namespace OpenTracing.Tag
{
    public abstract class AbstractTag<TValue>
    {
        protected AbstractTag(string key)
        {
            Key = key;
        }

        public string Key { get; }

        public abstract void Set(ISpan span, TValue value);
    }

    public sealed class StringTag : AbstractTag<string>
    {
        public StringTag(string key) : base(key) { }
        public override void Set(ISpan span, string value) => span.SetTag(Key, value);
    }

    public sealed class IntTag : AbstractTag<int>
    {
        public IntTag(string key) : base(key) { }
        public override void Set(ISpan span, int value) => span.SetTag(Key, value);
    }

    public sealed class BooleanTag : AbstractTag<bool>
    {
        public BooleanTag(string key) : base(key) { }
        public override void Set(ISpan span, bool value) => span.SetTag(Key, value);
    }

    public sealed class IntOrStringTag : AbstractTag<string>
    {
        public IntOrStringTag(string key) : base(key) { }
        public override void Set(ISpan span, string value) => span.SetTag(Key, value);
    }

    /// <summary>
    /// The standard tags that BelreVo.OpenTracing sets.
    /// </summary>
    public static class Tags
    {
        public static readonly BooleanTag Error = new BooleanTag("error");
        public static readonly StringTag HttpMethod = new StringTag("http.method");
        public static readonly IntTag HttpStatus = new IntTag("http.status_code");
        public static readonly StringTag HttpUrl = new StringTag("http.url");
        public static readonly StringTag PeerHostname = new StringTag("peer.hostname");
        public static readonly IntTag PeerPort = new IntTag("peer.port");
        public static readonly StringTag SpanKind = new StringTag("span.kind");
        public const string SpanKindClient = "client";
    }
}

namespace OpenTracing.Propagation
{
    public interface IFormat<TCarrier>
    {
    }

    public interface ITextMap : IEnumerable<KeyValuePair<string, string>>
    {
        void Set(string key, string value);
    }

    public static class BuiltinFormats
    {
        public static readonly IFormat<ITextMap> HttpHeaders = new Format<ITextMap>("HTTP_HEADERS");

        private sealed class Format<TCarrier> : IFormat<TCarrier>
        {
            private readonly string _name;
            public Format(string name) { _name = name; }
            public override string ToString() => _name;
        }
    }

    /// <summary>
    /// Writes the injected entries into the given dictionary.
    /// </summary>
    public sealed class TextMapInjectAdapter : ITextMap
    {
        private readonly IDictionary<string, string> _dictionary;

        public TextMapInjectAdapter(IDictionary<string, string> dictionary)
        {
            _dictionary = dictionary;
        }

        public void Set(string key, string value) => _dictionary[key] = value;

        public IEnumerator<KeyValuePair<string, string>> GetEnumerator() =>
            throw new NotSupportedException("TextMapInjectAdapter is write-only");

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>
    /// Reads the entries to extract from the given dictionary.
    /// </summary>
    public sealed class TextMapExtractAdapter : ITextMap
    {
        private readonly IDictionary<string, string> _dictionary;

        public TextMapExtractAdapter(IDictionary<string, string> dictionary)
        {
            _dictionary = dictionary;
        }

        public void Set(string key, string value) =>
            throw new NotSupportedException("TextMapExtractAdapter is read-only");

        public IEnumerator<KeyValuePair<string, string>> GetEnumerator() => _dictionary.GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace OpenTracing.Util
{
    /// <summary>
    /// The process's tracer: the no-op tracer until one is registered.
    /// </summary>
    public sealed class GlobalTracer
    {
        private static ITracer _tracer = Noop.NoopTracerFactory.Create();

        /// <summary>
        /// Gives the tracer registered at the moment of the call, so a caller that keeps this value
        /// from before Register goes on using the no-op tracer; OpenTracing's own GlobalTracer is
        /// itself an ITracer that forwards each call to whichever tracer is registered later.
        /// </summary>
        public static ITracer Instance => _tracer;

        public static bool IsRegistered() => !(_tracer is Noop.NoopTracerFactory.NoopTracer);

        public static void Register(ITracer tracer)
        {
            if (tracer == null)
                throw new ArgumentNullException(nameof(tracer));
            _tracer = tracer;
        }
    }
}

namespace OpenTracing.Noop
{
    using OpenTracing.Propagation;
    using OpenTracing.Tag;

    public static class NoopTracerFactory
    {
        public static ITracer Create() => new NoopTracer();

        /// <summary>
        /// Builds, starts and finishes spans that record nothing.
        /// </summary>
        internal sealed class NoopTracer : ITracer, IScopeManager, ISpanBuilder, ISpan, IScope, ISpanContext
        {
            public IScopeManager ScopeManager => this;
            public ISpan ActiveSpan => null;
            public ISpanBuilder BuildSpan(string operationName) => this;
            public void Inject<TCarrier>(ISpanContext spanContext, IFormat<TCarrier> format, TCarrier carrier) { }
            public ISpanContext Extract<TCarrier>(IFormat<TCarrier> format, TCarrier carrier) => null;

            public IScope Active => null;
            public IScope Activate(ISpan span, bool finishSpanOnDispose) => this;

            public ISpanBuilder AsChildOf(ISpanContext parent) => this;
            public ISpanBuilder AsChildOf(ISpan parent) => this;
            public ISpanBuilder IgnoreActiveSpan() => this;
            public ISpanBuilder WithTag(string key, string value) => this;
            public ISpanBuilder WithTag(string key, bool value) => this;
            public ISpanBuilder WithTag(string key, int value) => this;
            public ISpanBuilder WithTag(string key, double value) => this;
            public ISpanBuilder WithTag(BooleanTag tag, bool value) => this;
            public ISpanBuilder WithTag(IntOrStringTag tag, string value) => this;
            public ISpanBuilder WithTag(IntTag tag, int value) => this;
            public ISpanBuilder WithTag(StringTag tag, string value) => this;
            public IScope StartActive() => this;
            public ISpan Start() => this;

            public ISpanContext Context => this;
            public ISpan SetTag(string key, string value) => this;
            public ISpan SetTag(string key, bool value) => this;
            public ISpan SetTag(string key, int value) => this;
            public ISpan SetTag(string key, double value) => this;
            public ISpan SetTag(BooleanTag tag, bool value) => this;
            public ISpan SetTag(IntOrStringTag tag, string value) => this;
            public ISpan SetTag(IntTag tag, int value) => this;
            public ISpan SetTag(StringTag tag, string value) => this;
            public ISpan Log(IEnumerable<KeyValuePair<string, object>> fields) => this;
            public ISpan Log(string @event) => this;
            public ISpan SetOperationName(string operationName) => this;
            public void Finish() { }

            public ISpan Span => this;
            public void Dispose() { }

            public string TraceId => string.Empty;
            public string SpanId => string.Empty;
        }
    }
}
