// Stand-in for the maker's data services (DataService): the types its callers use.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.DataService
{
    public enum ParameterType_t
    {
        SERIAL_PARAM = 1,
        FDS_PARAM_TYPE_STRING = 2,
        Function = 3,
        PARM_CMDLINE = 4,
        PARAMETER_TYPE_PATH = 5,
        Template = 6,
        ParameterType_EXPLICIT_OVERRIDE = 7,
        URL = 8,
        Request = 9,
        PARAMTYPE_HEADER = 10,
        QUERY = 11,
        e_POST_BODY = 12,
        ParameterType_PATH_PARAM = PARAMETER_TYPE_PATH,
        paramURI = URL,
        PT_QUERYSTRING = QUERY,
    }

    public enum HttpMethod_t
    {
        kHttpMethodGet,
        kHttpMethodPost,
        kHttpMethodPut,
        kHttpMethodDelete,
        /// <summary>The service's own method for the path.</summary>
        kHttpMethodDefault,
        HTTP_DEFAULT = kHttpMethodDefault,
        HTTP_POST = kHttpMethodPost,
        HTTP_DELETE = kHttpMethodDelete,
        httpGet = kHttpMethodGet,
        httpPost = kHttpMethodPost,
        HttpMethod_Get = kHttpMethodGet,
        HTTP_GET = kHttpMethodGet,
        HTTP_PUT = kHttpMethodPut,
        HttpGet = kHttpMethodGet,
        HttpPost = kHttpMethodPost,
        GET = kHttpMethodGet,
        POST = kHttpMethodPost,
        PUT = kHttpMethodPut,
        HttpMethod_GET = kHttpMethodGet,
        HttpMethod_PUT = kHttpMethodPut,
        HttpMethod_POST = kHttpMethodPost,
        HM_GET = kHttpMethodGet,
        HM_PUT = kHttpMethodPut,
        Post = kHttpMethodPost,
    }

    [Guid("F3B81E6C-2D49-4A7F-9C05-8E1A6D4B3F72")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IRequest
    {
        void SetAllowResync(bool allowResync);
        void SetRawParameters(ParameterType_t type, string parameters);
        void SetHeader(string name, string value);
        void SetParameter(ParameterType_t type, string name, string value);
        string ServiceName { get; }
        /// <summary>The path of the resource on the service.</summary>
        string ResourceLocation { get; }
        /// <summary>The headers set, as a string[n, 2] of names and values.</summary>
        System.Array GetHeaders();
        HttpMethod_t HttpMethod { get; set; }
        byte[] Data { get; set; }
        /// <summary>How long a sign-in dialog may wait, in seconds; 0 shows none.</summary>
        int AuthDialogTimeout { get; set; }
        /// <summary>How long to wait for the answer, in milliseconds; 0 waits as long as the service takes.</summary>
        uint Timeout { get; set; }
        /// <summary>The service may answer late: it sends progress before the answer (times in milliseconds).</summary>
        void EnableLongRunningRequest(uint waitForFirstResponseChunkSec, uint connectTimeoutSec, uint sendReceiveTimeoutSec);
        /// <summary>Receives the progress updates of a long-running request.</summary>
        void SetProgressCallback(IProgressCallback callback);
        /// <summary>The answer must come from the service, never from a cache.</summary>
        void DisallowCachedResponse();
        /// <summary>A cached answer is used only once the service confirms it.</summary>
        void RequireRevalidationForCachedResponse();
    }

    [Guid("A0564FE8-9217-4542-8F34-4C11F985927D")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IProgressCallback
    {
        void OnUpdateReceived(string progressUpdate);
    }

    [Guid("6D0A4C27-8B5E-4F13-A9D6-1C7F3E8B2A40")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IResponse
    {
        uint StatusCode { get; }
        string StatusText { get; }
        string DataAsString { get; }
        /// <summary>The answer's bytes (a byte[]).</summary>
        System.Array DataAsBinary { get; }
        string GetHeaderValue(string name);
        bool RequestSucceeded();
        /// <summary>The class of the status: its hundreds (200 for 2xx, 500 for 5xx).</summary>
        uint StatusLevel { get; }
    }

    [Guid("B7E24F90-3A6C-4D18-8E5B-0F9D2C7A4E61")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IReceiverCallback
    {
        void OnResponseReceived(IResponse response);
    }

    [Guid("2A5C9E13-7F4B-4D60-B1A8-D3E6F0C9B752")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IReceiver
    {
        void CancelRequest();

        /// <summary>True once the response has been handed to the callback.</summary>
        bool IsResponseReady();

        /// <summary>The response, once it came within the timeout (milliseconds); otherwise a response whose
        /// status is RequestStatus.PENDING.</summary>
        IResponse ReceiveResponse(uint timeout);
    }

    /// <summary>The status of a response whose answer has not come yet.</summary>
    public enum RequestStatus : uint
    {
        PENDING = 0,
    }

    /// <summary>The state of a streamed answer: pending while chunks may still come.</summary>
    public enum StreamStatus_t
    {
        STREAM_STATUS_PENDING = 0,
        STREAM_STATUS_SUCCESS = 1,
        STREAM_STATUS_FAILURE = 2,
    }

    [Guid("4C7E2A19-6B3D-4F85-A0E2-9D1B7C5F3A68")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IStreamReceiverCallback
    {
        /// <summary>A chunk of the answer (a byte[]) and the stream's state after it.</summary>
        void OnDataReceived(System.Array data, StreamStatus_t status, IResponse response);
    }

    [Guid("B2F5D8E3-1A4C-4B97-8E6F-3C0A9D2B7E15")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IStreamReceiver
    {
        void CancelRequest();
    }

    [Guid("8E1F6B34-C5A7-4290-9D3E-4B0A7C1F5D86")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IExecutor
    {
        IRequest CreateRequest(string serviceName, string path);
        IResponse Execute(IRequest request);
        IReceiver AsyncExecute(IRequest request, IReceiverCallback callback);
        /// <summary>Sends the request; its answer comes to the callback in chunks.</summary>
        IStreamReceiver StreamAsyncExecute(IRequest request, IStreamReceiverCallback callback);
    }

    [ComImport]
    [Guid("8E1F6B34-C5A7-4290-9D3E-4B0A7C1F5D86")]
    [CoClass(typeof(ExecutorClass))]
    public interface Executor : IExecutor
    {
    }
}
