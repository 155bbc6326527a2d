/*
 * Executes service requests and turns their outcomes into a typed reply. Execute times the call.
 * GenerateServiceResponse checks the request and first tries to answer it from workstation files
 * read locally. Otherwise it encodes the function and arguments, calls the service through
 * RunAppWrapper, base64-decodes the returned string and deserializes the XML into T. Exceptions
 * raised on that path are caught in Execute and become replies whose Status is Cancel or Failure.
 * The two private exception types decide which status is used.
 */
using static BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FetcherWrapper;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;
using BelreVo.Platform.Xml;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// T needs a public parameterless constructor because cancel, failure and locally built replies
    /// are created with new T().
    /// </summary>
    public class IcsServiceProtocol<T> : IServiceProtocol<T>
        where T : IcsServiceResponse, new()
    {
        private readonly ILoggingService _loggingService;
        private const string keyValuePairEncodedArgumentFormat = "{0}={1}";

        private IcsServiceRequest ActiveRequest { get; set; }

        public IcsServiceProtocol()
        {
            _loggingService = new DefaultLoggingService();
        }

        public IcsServiceProtocol(ILoggingService loggingService)
        {
            Contract.Requires(loggingService != null);
            _loggingService = loggingService;
        }

        /// <summary>
        /// Formats key=value and base64-encodes its UTF-8 bytes. Values are not escaped, so KEY
        /// with value a=b becomes KEY=a=b before encoding, and a null value formats as KEY=.
        /// </summary>
        private static string EncodeArgument(string key, string value)
        {
            string plainText = string.Format(keyValuePairEncodedArgumentFormat, key, value);
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(plainText));
        }

        private static string EncodeRawArgument(string key, string value)
        {
            return string.Format(keyValuePairEncodedArgumentFormat, key, value);
        }

        /// <summary>
        /// Builds the argument array in this order: the encoded FUNCTION pair, then the encoded
        /// Arguments in dictionary order, then the raw RawArguments. For FetchSettings both
        /// dictionaries are null, so the array holds the FUNCTION=FetchSettings element alone.
        /// </summary>
        private static object[] GenerateServiceArguments(IcsServiceRequest request)
        {
            var arguments = new List<string>();

            arguments.Add(EncodeArgument("FUNCTION", request.Function));

            var encodedArgs = request.Arguments;
            if (encodedArgs != null)
            {
                arguments.AddRange(encodedArgs.Select(kv => EncodeArgument(kv.Key, kv.Value)));
            }

            var rawArgs = request.RawArguments;
            if (rawArgs != null)
            {
                arguments.AddRange(rawArgs.Select(kv => EncodeRawArgument(kv.Key, kv.Value)));
            }

            return arguments.Cast<object>().ToArray();
        }

        /// <summary>
        /// Requires a non-null string reply. A COM error, a null reply or a reply of any other type
        /// each becomes a ServiceProtocolFailureException, which Execute reports as Failure.
        /// </summary>
        private static string FetchServiceResponse(object[] argArray)
        {
            if (argArray == null)
            {
                return null;
            }

            object encodedResponse = null;
            try
            {
                encodedResponse = RunAppWrapper.RunIcsService(ref argArray);
            }
            catch (COMException exception)
            {
                throw new ServiceProtocolFailureException(exception.Message, exception);
            }

            if (encodedResponse == null)
            {
                throw new ServiceProtocolFailureException("ICS service did not return a response.");
            }
            if (!(encodedResponse is string))
            {
                throw new ServiceProtocolFailureException(
                    $"ICS service returned an unexpected type: {encodedResponse.GetType().Name}");
            }

            return encodedResponse as string;
        }

        /// <summary>
        /// Reverses the request encoding, turning base64 text into UTF-8 XML. Null or empty input
        /// returns null, which ends as the "No response was received." failure in Execute.
        /// Malformed base64 becomes a failure exception.
        /// </summary>
        private static string DecodeServiceResponse(string encodedResponse)
        {
            if (string.IsNullOrEmpty(encodedResponse))
            {
                return null;
            }

            string serializedResponse = null;
            try
            {
                byte[] encodedBytes = Convert.FromBase64String(encodedResponse);
                serializedResponse = Encoding.UTF8.GetString(encodedBytes);
            }
            catch (FormatException exception)
            {
                throw new ServiceProtocolFailureException("ICS service returned an improperly encoded result.", exception);
            }
            catch (DecoderFallbackException exception)
            {
                throw new ServiceProtocolFailureException("ICS service returned an improperly formatted result.", exception);
            }

            return serializedResponse;
        }

        /// <summary>
        /// A missing serializer or an object that is not a T yields null. A T whose IsValid is
        /// false, or XML rejected with InvalidOperationException, yields a failure exception. For
        /// example, a FetchWorkspaceSettingsResponse with an empty WorkspaceJsonState becomes a
        /// Failure reply.
        /// </summary>
        private static T DeserializeServiceResponseImpl(string serializedResponse, Type responseType)
        {
            if (string.IsNullOrEmpty(serializedResponse))
            {
                return null;
            }

            XmlSerializer serializer = SerializerFactory.GetSerializer(responseType);
            if (serializer == null)
            {
                return null;
            }

            try
            {
                using (TextReader textReader = new StringReader(serializedResponse))
                {
                    if (!(serializer.Deserialize(textReader) is T response))
                    {
                        return null;
                    }
                    if (!response.IsValid())
                    {
                        throw new ServiceProtocolFailureException("Failed to get a valid ICS service response.");
                    }
                    return response;
                }
            }
            catch (InvalidOperationException exception)
            {
                throw new ServiceProtocolFailureException("Failed to deserialize ICS service response.", exception);
            }
        }

        private static T DeserializeServiceResponse(string serializedResponse)
        {
            return DeserializeServiceResponseImpl(serializedResponse, typeof(T));
        }

        /// <summary>
        /// A null or non-executable request raises a cancel exception, which Execute reports as
        /// Cancel. The local workstation-file route is tried first, and the service is called only
        /// when that route gives null.
        /// </summary>
        private static T GenerateServiceResponse(IcsServiceRequest request)
        {
            if (request == null)
            {
                throw new ServiceProtocolCancelException("No request provided.");
            }
            if (!request.IsExecutable())
            {
                throw new ServiceProtocolCancelException("Request is not executable.");
            }

            T response = GenerateWorkstationFileServiceResponse(request);
            if (response == null)
            {
                response = GenerateIcsServiceResponse(request);
            }
            return response;
        }

        /// <summary>
        /// Runs the remote round trip in fixed order: build arguments, call, decode, deserialize.
        /// Each step consumes the previous output, and an empty reply passes through as null rather
        /// than as an exception.
        /// </summary>
        private static T GenerateIcsServiceResponse(IcsServiceRequest request)
        {
            if (request == null)
            {
                return null;
            }

            object[] requestArguments = IcsServiceProtocol<T>.GenerateServiceArguments(request);
            if (requestArguments == null)
            {
                throw new ServiceProtocolFailureException("Failed to generate request arguments.");
            }

            string encodedResponse = FetchServiceResponse(requestArguments);
            string respponse = DecodeServiceResponse(encodedResponse);
            return DeserializeServiceResponse(respponse);
        }

        /// <summary>
        /// Returns null, so the service is called instead, when the request lists no workstation
        /// files, any file cannot be read, T cannot take file contents, or applying them fails.
        /// Repeated names share one dictionary entry, so two empty names count once. An empty list
        /// reads nothing; when T accepts file contents, the reply is built without a service call.
        /// </summary>
        private static T GenerateWorkstationFileServiceResponse(IcsServiceRequest request)
        {
            var requestWithWorkstationFiles = request as IWorkstationFileServiceRequest;
            if (requestWithWorkstationFiles == null)
            {
                return null;
            }

            var workstationFilesAndContents = new Dictionary<string, string>();
            foreach (var fileName in requestWithWorkstationFiles.WorkstationFileNames)
            {
                string contents = null;
                // One failed read abandons the local route for the whole request, so partial local
                // results are never returned.
                if (!ConfigFileReader.TryReadFile(fileName, ref contents, "ic"))
                {
                    return null;
                }
                workstationFilesAndContents[fileName] = contents;
            }

            var response = new T() as IWorkstationFileServiceResponse;
            if (response == null)
            {
                return null;
            }
            if (!response.ApplyWorkstationFileResponse(workstationFilesAndContents))
            {
                return null;
            }
            return response as T;
        }

        /// <summary>
        /// A cancel exception gives Cancel with its message. A failure exception gives Failure with
        /// its inner exception, which may be null. Any other exception gives Failure with that
        /// exception attached. A null exception gives null.
        /// </summary>
        private static T GenerateServiceExceptionResponse(Exception ex)
        {
            if (ex is ServiceProtocolCancelException)
            {
                var cancelResponse = new T
                {
                    Status = IcsServiceStatus.Cancel,
                    Message = ex.Message
                };
                return cancelResponse;
            }
            if (ex is ServiceProtocolFailureException)
            {
                var failureResponse = new T
                {
                    Status = IcsServiceStatus.Failure,
                    Message = ex.Message,
                    Exception = ex.InnerException
                };
                return failureResponse;
            }
            if (ex != null)
            {
                var unknownFailureResponse = new T
                {
                    Status = IcsServiceStatus.Failure,
                    Message = ex.Message,
                    Exception = ex
                };
                return unknownFailureResponse;
            }
            return default(T);
        }

        /// <summary>
        /// Times and logs the request, then ensures a reply object: caught exceptions are mapped to
        /// Cancel or Failure replies, and a null result becomes a Failure with "No response was
        /// received."
        /// </summary>
        public T Execute(IcsServiceRequest request)
        {
            ActiveRequest = request;

            // Uses the runtime type of the request, so each request class is timed under its own
            // section name.
            var perfCheckSectionName = string.Format("ics_service_request_{0}", request.GetType());

            var tokenTimer = new TokenTimer(
                new TokenTimerDatabase(perfCheckSectionName),
                StartupTimingManager.Instance.GetNewInstanceId(),
                StartupTimingManager.Instance.GetCurrentSessionGuid());

            tokenTimer.TakeSnapshot($"Started {perfCheckSectionName}");

            T response = default(T);
            try
            {
                // The response is assigned inside the lambda, so TimeAction measures the whole
                // generation under a RunAppCall built from the function name.
                _loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey).TimeAction<RunAppCall>(
                    LoggingConstants.IcsServiceProtocolExecute,
                    () => { response = GenerateServiceResponse(request); },
                    () => new RunAppCall(request.Function));
            }
            catch (Exception ex)
            {
                response = GenerateServiceExceptionResponse(ex);
            }
            if (response == null)
            {
                response = new T
                {
                    Status = IcsServiceStatus.Failure,
                    Message = "No response was received."
                };
            }

            // These steps run after the reply is settled, so failed and cancelled requests are
            // timed as well.
            tokenTimer.TakeSnapshot($"Finished {perfCheckSectionName}");
            StartupTimingManager.Instance.PrintToStartupLog(tokenTimer, TimingMode.ServiceCalls);
            tokenTimer.Dispose();

            return response;
        }

        /// <summary>
        /// Decodes and deserializes an already received base64 string without calling the service.
        /// Exceptions become Cancel or Failure replies, but null or empty input returns null rather
        /// than a Failure reply.
        /// </summary>
        public T GenerateServiceResponse(string encodedStr)
        {
            try
            {
                string decodedStr = DecodeServiceResponse(encodedStr);
                return DeserializeServiceResponse(decodedStr);
            }
            catch (Exception ex)
            {
                return GenerateServiceExceptionResponse(ex);
            }
        }
    }

    /// <summary>
    /// Marks a failed step. It becomes a Failure reply whose Exception is the wrapped inner
    /// exception.
    /// </summary>
    internal class ServiceProtocolFailureException : Exception
    {
        public ServiceProtocolFailureException(string message) : this(message, null)
        {
        }

        public ServiceProtocolFailureException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }

    /// <summary>
    /// Marks a request that should not run. It becomes a Cancel reply carrying only its message.
    /// </summary>
    internal class ServiceProtocolCancelException : Exception
    {
        public ServiceProtocolCancelException(string message) : base(message)
        {
        }
    }
}
