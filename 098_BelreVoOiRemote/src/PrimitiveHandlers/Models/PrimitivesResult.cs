using System;
using System.Collections.Generic;
using System.Linq;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.Common.Services;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Converters;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models
{
    /// <summary>
    /// Wraps a primitive call result to include errors which occurred during processing.
    /// </summary>
    /// <typeparam name="TData">Type of the returned data from the primitive.</typeparam>
    /// <typeparam name="TErrorContext">Type for all errors.</typeparam>
    public class PrimitivesResult<TData, TErrorContext> : IPrimitivesResult
    {
        /// <summary>
        /// Whether the call completed with faults.
        /// </summary>
        [JsonProperty("hasError")]
        public bool HasError => Errors != null && Errors.Count > 0;

        /// <summary>
        /// Data returned from the call, if any was returned.
        /// </summary>
        [JsonProperty("data", NullValueHandling = NullValueHandling.Ignore)]
        public TData Data { get; }

        /// <summary>
        /// Errors which occurred during processing, if any.
        /// </summary>
        [JsonProperty("errors", NullValueHandling = NullValueHandling.Ignore)]
        public IReadOnlyList<PrimitivesResultError<TErrorContext>> Errors { get; }

        /// <summary>
        /// Generated ID of the current execution instance.
        /// </summary>
        [JsonProperty("traceId", NullValueHandling = NullValueHandling.Ignore)]
        public string TraceId { get; }

        /// <summary>
        /// Initializes <see cref="PrimitivesResult{TData,TErrorContext}"/>.
        /// </summary>
        /// <param name="data">Data returned form the call, if any.</param>
        /// <param name="errors">Errors which occurred during processing, if any.</param>
        public PrimitivesResult(TData data, IReadOnlyList<PrimitivesResultError<TErrorContext>> errors)
            : this(data, errors, null)
        {
        }

        /// <summary>
        /// Initializes <see cref="PrimitivesResult{TData,TErrorContext}"/>.
        /// </summary>
        /// <param name="data">Data returned form the call, if any.</param>
        public PrimitivesResult(TData data = default(TData))
            : this(data, null, null)
        {
        }

        /// <summary>
        /// Initializes <see cref="PrimitivesResult{TData,TErrorContext}"/>.
        /// </summary>
        /// <param name="errors">Errors which occurred during processing, if any.</param>
        public PrimitivesResult(IReadOnlyList<PrimitivesResultError<TErrorContext>> errors)
            : this(default(TData), errors, null)
        {
        }

        /// <summary>
        /// All public constructors funnel into this one with a null trace id. Only WithTraceId sets
        /// one, so serialized results leave out traceId until the converter stamps it.
        /// </summary>
        private PrimitivesResult(TData data, IReadOnlyList<PrimitivesResultError<TErrorContext>> errors, string traceId)
        {
            Data = data;
            Errors = errors;
            TraceId = traceId;
        }

        internal PrimitivesResult<TData, TErrorContext> WithTraceId(string traceId)
        {
            // A copy is made instead of a mutation because every property is get-only. Data and
            // the errors list are shared by reference with the source.
            return new PrimitivesResult<TData, TErrorContext>(Data, Errors, traceId);
        }

        /// <summary>
        /// This returns null rather than an empty token when no error list exists, and the log line
        /// above allows for that with the null-conditional.
        /// </summary>
        JToken IPrimitivesResult.ErrorsToJToken() => Errors != null
            ? JToken.FromObject(Errors, JsonSerializer.Create(JsonSettingsProvider.DefaultJsonSerializerSettings))
            : null;

        /// <summary>
        /// The non-generic interface lets the converter stamp a trace id without knowing TData or
        /// TErrorContext.
        /// </summary>
        object IPrimitivesResult.WithTraceId(string traceId) => WithTraceId(traceId);
    }

    /// <summary>
    /// Represents a single error that occurred in a primitive call.
    /// </summary>
    /// <typeparam name="TErrorContext">Type of the error context.</typeparam>
    public class PrimitivesResultError<TErrorContext>
    {
        /// <summary>
        /// Error code that describes the error.
        /// </summary>
        [JsonProperty("code")]
        public string Code { get; }

        /// <summary>
        /// Message that occurred in the Host when the error came into being, if any.
        /// </summary>
        [JsonProperty("hostMessage", NullValueHandling = NullValueHandling.Ignore)]
        public string HostMessage { get; }

        /// <summary>
        /// Extension data related to the call, if any.
        /// </summary>
        [JsonProperty("context", NullValueHandling = NullValueHandling.Ignore)]
        public TErrorContext Context { get; }

        /// <summary>
        /// This internal constructor takes a host message as given. The public constructor below
        /// always sanitizes the message from an exception.
        /// </summary>
        internal PrimitivesResultError(string code, string hostMessage = null, TErrorContext context = default)
        {
            Code = code;
            HostMessage = hostMessage;
            Context = context;
        }

        /// <summary>
        /// Initializes <see cref="PrimitivesResultError{TErrorContext}"/>.
        /// </summary>
        /// <param name="exception">The exception which caused the error.</param>
        /// <param name="code">Error code that describes the error.</param>
        /// <param name="context">Extension data related to the call, if any.</param>
        public PrimitivesResultError(Exception exception, string code, TErrorContext context = default)
        {
            Code = code;
            // The message is derived from the exception and the code, so the same code always goes
            // through the same sanitizer used by the converter's catch path.
            HostMessage = PrimitivesErrorMessageSanitizer.Sanitize(exception, code);
            Context = context;
        }
    }

    /// <summary>
    /// Context related to deck-changing operations with index of slide in Presentation.Slides.
    /// </summary>
    public class SlideIdWithIndex
    {
        /// <summary>
        /// The ID of the slide.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId { get; }

        /// <summary>
        /// The slide index.
        /// </summary>
        [JsonProperty("index")]
        public int Index { get; }

        /// <summary>
        /// Initializes <see cref="SlideIdWithIndex"/>.
        /// </summary>
        /// <param name="slideId">The ID of the slide.</param>
        /// <param name="index">The slide index.</param>
        public SlideIdWithIndex(string slideId, int index)
        {
            // Serialization needs a slide id, so null is rejected here instead of being written as
            // a missing field.
            SlideId = slideId ?? throw new ArgumentNullException(nameof(slideId));
            Index = index;
        }
    }

    /// <summary>
    /// Context related to deck-changing operations with index of shape in Slide.Shapes.
    /// </summary>
    public class ShapeRefWithIndex
    {
        /// <summary>
        /// The shapeRef.
        /// </summary>
        [JsonIgnore]
        public ShapeRef ShapeRef { get; }

        /// <summary>
        /// The id of the shape.
        /// </summary>
        [JsonProperty("id")]
        public string Id => ShapeRef.Id;

        /// <summary>
        /// The slideId of the shape.
        /// </summary>
        [JsonProperty("slideId")]
        public string SlideId => ShapeRef.SlideId;

        /// <summary>
        /// The name of the shape.
        /// </summary>
        [JsonProperty("name", NullValueHandling = NullValueHandling.Ignore)]
        public string Name => ShapeRef.Name;

        /// <summary>
        /// The index of the shape.
        /// </summary>
        [JsonProperty("index")]
        public int Index { get; }

        /// <summary>
        /// Initializes <see cref="ShapeRefWithIndex"/>
        /// </summary>
        /// <param name="shapeRef">The ShapeRef.</param>
        /// <param name="index">The index of the shape.</param>
        public ShapeRefWithIndex(ShapeRef shapeRef, int index)
        {
            // Id, SlideId and Name all read through ShapeRef. A null ShapeRef would fail only
            // later during serialization, so it is rejected here.
            ShapeRef = shapeRef ?? throw new ArgumentNullException(nameof(shapeRef));
            Index = index;
        }
    }
}
