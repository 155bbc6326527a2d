// Stand-in for the FQL client library of the maker's formula service: the request, response and
// result shapes its callers use. The answers are computed by FqlEngine from the data files in
// stubs/data/fql.
using System.Collections;
using System.Collections.Generic;

namespace BelreVo.Interop.FQLDLL
{
    public enum ResponseStatus
    {
        responseStatusGood,
        responseStatusBad,
        Unexpected,
        ServerError
    }

    public enum ResultStatus
    {
        resultStatusGood,
        resultStatusFailed,
        UnexpectedError
    }

    /// <summary>What the server may leave out of a batch's answers (flags, as the caller combines them).</summary>
    [System.Flags]
    public enum SuppressionMode
    {
        None = 0
    }

    public interface IRequestBase
    {
    }

    public interface IRequestList : IRequestBase
    {
        bool PreserveOrder { get; set; }

        int Count { get; }

        void Add(string ids, string formula);
    }

    public class RequestListClass : IRequestList
    {
        internal readonly List<KeyValuePair<string, string>> Items = new List<KeyValuePair<string, string>>();

        public bool PreserveOrder { get; set; }

        public int Count => Items.Count;

        public void Add(string ids, string formula)
        {
            Items.Add(new KeyValuePair<string, string>(ids, formula));
        }

        public SuppressionMode SuppressionMode { get; private set; }

        public void SetSuppressionMode(SuppressionMode mode)
        {
            SuppressionMode = mode;
        }
    }

    public interface IRow
    {
        int Count { get; }

        object this[int column] { get; }
    }

    public interface IResult : IEnumerable
    {
        ResultStatus Status { get; }

        string Message { get; }

        int Count { get; }

        IRow this[int row] { get; }
    }

    public interface IResponse
    {
        ResponseStatus Status { get; }

        int Count { get; }

        IResult get_Item(int index);

        [System.Runtime.CompilerServices.IndexerName("Result")]
        IResult this[int index] { get; }

        string get_Metadata(string name);
    }

    internal class Row : IRow
    {
        private readonly object[] _values;

        public Row(params object[] values)
        {
            _values = values;
        }

        public int Count => _values.Length;

        public object this[int column] => _values[column];
    }

    internal class Result : IResult
    {
        private readonly List<IRow> _rows;

        public Result(ResultStatus status, string message, IEnumerable<IRow> rows)
        {
            Status = status;
            Message = message;
            _rows = new List<IRow>(rows);
        }

        public ResultStatus Status { get; }

        public string Message { get; }

        public int Count => _rows.Count;

        public IRow this[int row] => _rows[row];

        public IEnumerator GetEnumerator() => _rows.GetEnumerator();
    }

    internal class Response : IResponse
    {
        private readonly List<IResult> _results;
        private readonly Dictionary<string, string> _metadata;

        public Response(ResponseStatus status, List<IResult> results, Dictionary<string, string> metadata)
        {
            Status = status;
            _results = results;
            _metadata = metadata;
        }

        public ResponseStatus Status { get; }

        public int Count => _results.Count;

        public IResult get_Item(int index) => _results[index];

        [System.Runtime.CompilerServices.IndexerName("Result")]
        public IResult this[int index] => _results[index];

        public string get_Metadata(string name)
        {
            string value;
            return _metadata.TryGetValue(name, out value) ? value : string.Empty;
        }
    }
}
