/*
 * Turns the JSON returned by the FQL service into PipeFqlResponse objects, and holds the
 * DataService session used for those requests. FqlJsonConverter loads each result object and
 * builds its formula from "$symbol" and "$expression". A non-zero "$error" becomes an FqlError;
 * otherwise the jagged "$value" array and the optional "$value.links" array become rectangular
 * grids, which ArrayResizing collapses to matching shapes. PipeFqlSession executes its first
 * request as soon as it is constructed and keeps the returned state id. CheckState sends that id
 * back and sorts a failed response into Invalid or Unknown.
 */
using System.ComponentModel;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Google.Protobuf.Collections;
using Google.Protobuf.WellKnownTypes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Globalization;
using System.Linq;
using Type = System.Type;

namespace BelreVo.LEO.CoiHook.Fql
{
    /// <summary>
    /// Wraps formula and response
    /// </summary>
    internal class PipeFqlResponse
    {
        public PipeFqlResponse(FdsFormula formula, IFqlResponse response)
        {
            Formula = formula;
            Response = response;
        }

        public FdsFormula Formula { get; private set; }

        public IFqlResponse Response { get; private set; }
    }

    /// <summary>
    /// A read-only converter registered for PipeFqlResponse and for plain object, so it also
    /// handles each scalar cell inside the "$value" arrays. CanWrite is false and WriteJson throws
    /// NotSupportedException, so it cannot serialize.
    /// </summary>
    internal class FqlJsonConverter : JsonConverter
    {

        private const string StringNa = "@NA";
        public override bool CanWrite { get { return false; } }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }

        public override bool CanConvert(Type objectType)
        {
            // Returning true for object is what sends every untyped array element through ReadJson
            // when GetValue asks for object[][].
            return (objectType == typeof(PipeFqlResponse) || objectType == typeof(object));
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // For a top-level response the whole JSON object is loaded. For any other token the
            // reader is positioned on a scalar, and its raw value is returned unless it is the
            // missing-value marker.
            if (objectType == typeof(PipeFqlResponse))
            {
                return CreateFqlResult(reader, serializer);
            }

            if (string.Equals(reader.Value.ToString(), StringNa, StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }

            return reader.Value;
        }

        private PipeFqlResponse CreateFqlResult(JsonReader reader, JsonSerializer serializer)
        {
            JObject response = JObject.Load(reader);
            var formula = new FdsFormula(response.Value<string>("$symbol"), response.Value<string>("$expression"), null);

            var error = response.Value<int>("$error");
            // Any non-zero error code discards the value and the links and yields an FqlError that
            // still carries the formula, so the caller can tell which query failed.
            if (error != 0)
            {
                return new PipeFqlResponse(formula, new FqlError());
            }

            var result = GetValue(response, serializer);
            var links = GetLinks(response, result, serializer);

            // Links are checked only when present. GetLinks sizes them to the values' column
            // count, so in practice only the row count can differ; on a mismatch the query is
            // logged and an FqlError is returned, and CoCollapse never pairs cells from
            // differently shaped grids.
            if (links != null && (result.GetLength(0) != links.GetLength(0) || result.GetLength(1) != links.GetLength(1)))
            {
                Log.Error($"Value dimensions of [{result.GetLength(0)},{result.GetLength(1)}] do not match links dimensions of [{links.GetLength(0)},{links.GetLength(1)}] " +
                   $"for query {formula.QueryKey}");

                return new PipeFqlResponse(formula, new FqlError());
            }

            // Both grids are collapsed using the values' shape. For example, a 1x1 value becomes a
            // scalar with its link at [0,0], and a 1x3 value becomes a three-element array with
            // links to match.
            var collapsedResult = ArrayResizing.CoCollapse(result, links);

            return new PipeFqlResponse(formula, new FqlResponse(collapsedResult.Item1, collapsedResult.Item2));
        }

        private object[,] GetValue(JToken response, JsonSerializer serializer)
        {
            // The cells of "$value" pass through this converter as it is read as a jagged array.
            // The result is then padded into a rectangle as wide as its longest row.
            return response["$value"].ToObject<object[][]>(serializer).MakeSquareObject();
        }

        private static object[,] GetLinks(JToken response, object[,] result, JsonSerializer serializer)
        {
            // A missing "$value.links" key makes the indexer return null and the ?. skip
            // conversion. The null links skip the dimension check, and Collapse turns them into
            // null.
            var linksToken = response["$value.links"];
            return linksToken?.ToObject<string[][]>(serializer).MakeSquareObject(result);
        }
    }


    internal static class ArrayResizing
    {

        /// <summary>
        /// Reduces input to the smallest shape that sizeMatch allows. A 1x1 shape gives the single
        /// cell, and one row or one column gives a one-dimensional array; for example, a 3x1
        /// sizeMatch gives result[row] = input[row,0] for rows 0 to 2. Any other shape returns
        /// input unchanged. Only sizeMatch's dimensions are read, so input needs at least that many
        /// rows and columns. Null input returns null.
        /// </summary>
        public static object Collapse(this object[,] input, object[,] sizeMatch)
        {
            if (input == null)
            {
                return null;
            }

            int sizeMatchRows = sizeMatch.GetLength(0);
            int sizeMatchCols = sizeMatch.GetLength(1);

            if (sizeMatchRows == 1 && sizeMatchCols == 1)
            {
                return input[0, 0];
            }

            if (sizeMatchRows == 1)
            {
                object[] result = new object[sizeMatchCols];
                for (int col = 0; col < sizeMatchCols; col++)
                {
                    result[col] = input[0, col];
                }

                return result;
            }

            if (sizeMatchCols == 1)
            {
                object[] result = new object[sizeMatchRows];
                for (int row = 0; row < sizeMatchRows; row++)
                {
                    result[row] = input[row, 0];
                }
                return result;
            }

            return input;
        }

        public static object Collapse(this object[,] input)
        {
            return Collapse(input, input);
        }

        /// <summary>
        /// The main grid is collapsed by its own shape and the secondary grid by the main grid's
        /// shape, so both come back as the same kind: scalar, vector or grid.
        /// </summary>
        public static Tuple<object, object> CoCollapse(object[,] mainInput, object[,] secondaryInput)
        {
            var collapsed = Collapse(mainInput);
            return Tuple.Create(
                collapsed,
                Collapse(secondaryInput, mainInput));
        }

        /// <summary>
        /// The grid has input.Length rows. A null row stays all-null, and a row shorter than cols
        /// is padded with null on the right.
        /// </summary>
        private static object[,] MakeSquareObject<T>(this T[][] input, int cols)
        {
            if (input == null)
            {
                return null;
            }
            var output = new object[input.Length, cols];

            for (int i = 0; i < input.Length; i++)
            {
                T[] array = input[i];
                if (array == null)
                {
                    continue;
                }

                for (int j = 0; j < array.Length; j++)
                {
                    output[i, j] = array[j];
                }
            }

            return output;
        }

        public static object[,] MakeSquareObject<T>(this T[][] input, object[,] colsMatch)
        {
            return MakeSquareObject(input, colsMatch.GetLength(1));
        }

        public static object[,] MakeSquareObject<T>(this T[][] input)
        {
            if (input == null)
            {
                return null;
            }
            // Appending 0 lets Max succeed when input is empty or every row is null, which gives a
            // zero-column grid. Rows of length 2, null and 4 give 4 columns.
            var colMaxEnumerable = input.Where(column => column != null).Select(column => column.Length).Concat(new int[] { 0 });
            int columns = colMaxEnumerable.Max();
            return MakeSquareObject(input, columns);
        }



    }

    class FqlResponseException : Exception
    {
        public FqlResponseException(BelreVo.Interop.DataService.IResponse response)
            : base(string.Format(CultureInfo.InvariantCulture, "FQL response code is {0} with status {1}", response.StatusCode, response.StatusText))
        {
        }
    }

    /// <summary>
    /// Constructing a session executes the request at once and throws FqlResponseException unless
    /// it succeeds. LastResponse holds the latest response from the constructor or from CheckState,
    /// and RefreshSession reads it after either call.
    /// </summary>
    class PipeFqlSession
    {
        private readonly string _sessionId;
        public BelreVo.Interop.DataService.IResponse LastResponse { get; private set; }

        public enum State
        {
            [Description("The session still has valid state")]
            Valid,
            [Description("The session's state cannot be read, possible because of expiration")]
            Invalid,
            [Description("The session's state is unknown because the request failed for some other reason")]
            Unknown
        }

        /// <summary>
        /// This exact status text is compared only when the legacy check mode is on.
        /// </summary>
        private const string InvalidStateMessage = @"SERVICE CANNOT READ/SET FQL STATE";

        /// <summary>
        /// The value is read from the registry on every access and defaults to false, so the check
        /// mode can change between two CheckState calls.
        /// </summary>
        private bool _useLegacyFqlStateCheck
        {
            get => RegistryHelper.GetRegistryBoolSetting("Excel Link", "UseLegacyFqlStateCheck", false);
            set => RegistryHelper.SetRegistryBoolSetting("Excel Link", "UseLegacyFqlStateCheck", value);
        }

        public PipeFqlSession(BelreVo.Interop.DataService.IExecutor executor, BelreVo.Interop.DataService.IRequest request)
        {
            LastResponse = executor.Execute(request);
            if (LastResponse.RequestSucceeded())
            {
                // The id comes from a response header and is later sent back in the POST body as
                // FQL_STATE_ID by AddSessionId.
                _sessionId = LastResponse.GetHeaderValue("X-Fql-Service-State-Id");
            }
            else
            {
                throw new FqlResponseException(LastResponse);
            }
        }

        public void AddSessionId(BelreVo.Interop.DataService.IRequest request)
        {
            // This changes the caller's request, so it has to run before Execute, which is the
            // order CheckState uses.
            request.SetParameter(ParameterType_t.e_POST_BODY, "FQL_STATE_ID", _sessionId);
        }

        /// <summary>
        /// A successful response means Valid. On failure a warning is logged first. In legacy mode
        /// the exact status text selects Invalid. Otherwise status 404 selects Invalid and anything
        /// else selects Unknown; for example, 500 gives Unknown. RefreshSession rebuilds the
        /// session on Invalid and gives up on Unknown.
        /// </summary>
        public State CheckState(BelreVo.Interop.DataService.IExecutor executor, BelreVo.Interop.DataService.IRequest request)
        {
            AddSessionId(request);
            LastResponse = executor.Execute(request);

            if (LastResponse.RequestSucceeded())
            {
                return State.Valid;
            }

            Log.Warn(string.Format(CultureInfo.InvariantCulture, "CheckState did not succeed, FQL response code is {0} with status {1}", LastResponse.StatusCode, LastResponse.StatusText));
            if (_useLegacyFqlStateCheck)
            {
                return LastResponse.StatusText == InvalidStateMessage
                      ? State.Invalid
                      : State.Unknown;
            }

            return LastResponse.StatusCode == 404
                ? State.Invalid
                : State.Unknown;
        }


    }
}
