using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.StartupTimingManager;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;
using static BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FetcherWrapper;
using BelreVo.Platform.Xml;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Represents an ICS service protocol which executes requests via TORVOZO third pipe.
    /// </summary>
    /// <typeparam name="T">Response type.</typeparam>
    public class IcsServiceTorvozoProtocol<T> : IServiceProtocol<T> where T : IcsServiceResponse, new()
    {
        #region Members

        /// <summary>
        /// Reserved argument key that carries the function name to the service.
        /// </summary>
        private static readonly string FUNCTION_KEY = "FUNCTION";
        private readonly string ERROR_MESSAGE = "TORVOZO Third Pipe Request Failed: IcsServiceProtocolExecute Code: {0} StatusText: {1} Request-key: {2}";
        #endregion

        #region Methods

        private string FormatErrorMessage(uint statusCode, string statusText, string requestKey)
        {
            return string.Format(ERROR_MESSAGE, statusCode, statusText, requestKey);
        }

        /// <summary>
        /// Generates an empty <see cref="IcsServiceResponse"/> response with a failed status.
        /// </summary>
        /// <returns><see cref="IcsServiceResponse"/> response object.</returns>
        private static T GenerateEmptyResponse()
        {
            // Used when the service gave back nothing usable, so callers always get a response
            // object rather than null.
            var response = new T
            {
                Status = IcsServiceStatus.Failure,
                Message = "No response was received."
            };

            return response;
        }

        /// <summary>
        /// Generates the service arguments from an <see cref="IcsServiceRequest"/> request object.
        /// </summary>
        /// <param name="request"><see cref="IcsServiceRequest"/> request object.</param>
        /// <returns><see cref="Dictionary{TKey, TValue}"/> arguments.</returns>
        private static Dictionary<string, string> GenerateServiceArguments(IcsServiceRequest request)
        {
            var args = new Dictionary<string, string>();

            // FUNCTION is written first, so a request argument with the same key overwrites it;
            // raw arguments in turn overwrite normal ones.
            args[FUNCTION_KEY] = request.Function;

            var kvpArgs = request.Arguments ?? new Dictionary<string, string>();

            foreach (var key in kvpArgs.Keys)
            {
                args[key] = kvpArgs[key];
            }

            var rawArgs = request.RawArguments ?? new Dictionary<string, string>();

            foreach (var key in rawArgs.Keys)
            {
                args[key] = rawArgs[key];
            }

            return args;
        }

        /// <summary>
        /// Fetches the service response for the specified service arguments.
        /// </summary>
        /// <param name="args">Service arguments.</param>
        /// <returns>Service response.</returns>
        private string FetchServiceResponse(Dictionary<string, string> args)
        {
            var result = string.Empty;

            // Every argument, including FUNCTION, is sent as a command-line parameter.
            IList<ThirdPipeRequestParameter> parameters = args.Keys.Select(
                key => new ThirdPipeRequestParameter(BelreVo.Interop.DataService.ParameterType_t.PARM_CMDLINE,
                key, args[key])).ToList();

            BelreVo.Interop.DataService.IResponse response = null;
            try
            {
                LoggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey)
                    .TimeAction(LoggingConstants.IcsServiceProtocolExecute,
                    () =>
                    {
                        response = ThirdPipeWrapper.ExecuteIcsServiceMethod(parameters);
                    },
                    () =>
                    {
                        // This builds timing data from the response, so it depends on the execute
                        // action having set response first.
                        return new ThirdPipeCall(args[FUNCTION_KEY], response.GetHeaderValue(LoggingConstants.ChainIdKey));
                    });

                // A failed status is logged with its request key, and an empty string is returned;
                // that later becomes the "No response was received." response.
                if (!response.RequestSucceeded())
                {
                    Log.Warn(FormatErrorMessage((uint)response.StatusCode, response.StatusText, response.GetHeaderValue("X-DataDirect-Request-Key")));

                    return result;
                }
                result = response.DataAsString;
            }
            catch (Exception ex)
            {
                // Any exception in the call is logged and swallowed, giving an empty result
                // instead of an error.
                Log.Error(ex);
            }

            return result;
        }

        /// <summary>
        /// Retrieves the <see cref="IcsServiceResponse"/> response object from the service response string.
        /// </summary>
        /// <param name="encodedResponse">Service response string.</param>
        /// <returns><see cref="IcsServiceResponse"/> response object.</returns>
        private static string DecodeServiceResponse(string encodedResponse)
        {
            // Empty input gives null, which the deserializer turns into the empty failure
            // response.
            if (string.IsNullOrEmpty(encodedResponse))
            {
                return null;
            }

            string decodedResponse = null;

            try
            {
                // The service reply is Base64 text holding UTF-8 XML.
                var responseBytes = Convert.FromBase64String(encodedResponse);
                decodedResponse = Encoding.UTF8.GetString(responseBytes);
            }
            catch (FormatException ex)
            {
                // Decoding faults are turned into protocol failures, which Execute maps to a
                // Failure status that keeps the inner exception.
                throw new TorvozoServiceProtocolFailureException("ICS service returned an improperly encoded result.", ex);
            }
            catch (DecoderFallbackException ex)
            {
                throw new TorvozoServiceProtocolFailureException("ICS service returned an improperly formatted result.", ex);
            }

            return decodedResponse;
        }

        /// <summary>
        /// Retrieves the <see cref="IcsServiceResponse"/> response object from the service response string.
        /// </summary>
        /// <param name="serializedResponse">Service response string.</param>
        /// <returns><see cref="IcsServiceResponse"/> response object.</returns>
        private static T DeserializeServiceResponseImpl(string serializedResponse)
        {
            if (string.IsNullOrEmpty(serializedResponse))
            {
                return GenerateEmptyResponse();
            }

            // A null serializer gives the empty failure response rather than an exception.
            var serializer = SerializerFactory.GetSerializer(typeof (T));

            if (serializer == null)
            {
                return GenerateEmptyResponse();
            }

            try
            {
                using (TextReader textReader = new StringReader(serializedResponse))
                {
                    // A root of another type yields null through "as", which gives the empty
                    // failure response.
                    var response = serializer.Deserialize(textReader) as T;
                    if (response == null)
                    {
                        return GenerateEmptyResponse();
                    }

                    // An invalid response that deserialized is treated as a failure, not returned
                    // with its own status.
                    if (!response.IsValid())
                    {
                        throw new TorvozoServiceProtocolFailureException("Failed to get a valid ICS service response.");
                    }

                    return response;
                }
            }
            catch (InvalidOperationException ex)
            {
                // XmlSerializer wraps XML faults in InvalidOperationException.
                throw new TorvozoServiceProtocolFailureException("Failed to deserialize ICS service response.", ex);
            }
        }

        /// <summary>
        /// Retrieves the <see cref="IcsServiceResponse"/> response object from the service response string.
        /// </summary>
        /// <param name="serializedResponse">Service response string.</param>
        /// <returns><see cref="IcsServiceResponse"/> response object.</returns>
        private static T DeserializeServiceResponse(string serializedResponse)
        {
            return DeserializeServiceResponseImpl(serializedResponse);
        }

        /// <summary>
        /// Generates a service response given an <see cref="IcsServiceRequest"/> request.
        /// </summary>
        /// <param name="request"><see cref="IcsServiceRequest"/> request.</param>
        /// <returns><see cref="IcsServiceResponse"/> response.</returns>
        private T GenerateServiceResponse(IcsServiceRequest request)
        {
            // Cancel exceptions become a Cancel status response in Execute, not a failure.
            if (request == null)
            {
                throw new TorvozoServiceProtocolCancelException("No request provided.");
            }

            if (!request.IsExecutable())
            {
                throw new TorvozoServiceProtocolCancelException("Request is not executable.");
            }

            // A local file answer is tried first; null means fall back to the service call.
            var response = GenerateWorkstationFileServiceResponse(request);

            if (response == null)
            {
                response = GenerateIcsServiceResponse(request);
            }

            return response;
        }

        /// <summary>
        /// Generates an ICS service response by querying TORVOZO for the specified request.
        /// </summary>
        /// <param name="request">ICS service request</param>
        /// <returns>ICS service response</returns>
        private T GenerateIcsServiceResponse(IcsServiceRequest request)
        {
            var args = GenerateServiceArguments(request);
            return DeserializeServiceResponse(DecodeServiceResponse(FetchServiceResponse(args)));
        }

        /// <summary>
        /// Determines if the request is an <see cref="IWorkstationFileServiceRequest"/> request and
        /// generates an appropriate response if possible.
        /// </summary>
        /// <param name="request">ICS service request.</param>
        /// <returns>ICS service response if successful, otherwise null.</returns>
        private static T GenerateWorkstationFileServiceResponse(IcsServiceRequest request)
        {
            // Requests that do not use workstation files fall through to the service.
            IWorkstationFileServiceRequest wsRequest = request as IWorkstationFileServiceRequest;
            if (wsRequest == null)
            {
                return default(T);
            }

            var responses = new Dictionary<string, string>();

            foreach (var filename in wsRequest.WorkstationFileNames)
            {
                string fileContents = null;
                // A single unreadable file abandons the local path entirely, so the service is
                // called instead of returning partial data.
                if (!ConfigFileReader.TryReadFile(filename, ref fileContents, "ic"))
                {
                    return default(T);
                }

                // Duplicate file names overwrite, so the handler may see fewer entries than names
                // were given.
                responses[filename] = fileContents;
            }

            // A response type that does not use workstation files gives null here, and the service
            // is called instead.
            var handler = new T() as IWorkstationFileServiceResponse;
            if (handler == null)
            {
                return null;
            }

            if (!handler.ApplyWorkstationFileResponse(responses))
            {
                return null;
            }

            return handler as T;
        }

        /// <summary>
        /// Generates an <see cref="IcsServiceResponse"/> response from a <see cref="Exception"/> object.
        /// </summary>
        /// <param name="ex"><see cref="Exception"/> object.</param>
        /// <returns><see cref="IcsServiceResponse"/> response.</returns>
        private static T GenerateServiceExceptionResponse(Exception ex)
        {
            // Checked in order: cancel, then protocol failure, then any other exception. For
            // protocol failures the inner exception is kept, not the wrapper.
            if (ex is TorvozoServiceProtocolCancelException)
            {
                var cancelResponse = new T
                {
                    Status = IcsServiceStatus.Cancel,
                    Message = ex.Message
                };

                return cancelResponse;
            }

            if (ex is TorvozoServiceProtocolFailureException)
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
                var errorResponse = new T
                {
                    Status = IcsServiceStatus.Failure,
                    Message = ex.Message,
                    Exception = ex
                };

                return errorResponse;
            }

            // Reached only when ex is null.
            return GenerateEmptyResponse();
        }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsServiceTorvozoProtocol{T}"/> class.
        /// <remarks>For use in cases where we are calling from project other than Startup</remarks>
        /// </summary>
        /// <param name="loggingService">The logging service.</param>
        public IcsServiceTorvozoProtocol(ILoggingService loggingService)
        {
            // The logger is used to time the service call, so it must not be null.
            Contract.Requires(loggingService != null);

            LoggingService = loggingService;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsServiceTorvozoProtocol{T}"/> class.
        /// </summary>
        public IcsServiceTorvozoProtocol()
        {
            // Falls back to a default logger when none is injected.
            LoggingService = new DefaultLoggingService();
        }
        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the active <see cref="IcsServiceRequest"/> request.
        /// </summary>
        /// <value>The active <see cref="IcsServiceRequest"/> request.</value>
        private IcsServiceRequest ActiveRequest { get; set; }

        private ILoggingService LoggingService { get; }

        #endregion

        #region IServiceProtocol<T> Members

        /// <summary>
        /// Executes the service request and returns a deserialized response object.
        /// </summary>
        /// <param name="request"><see cref="IcsServiceRequest"/> request to execute.</param>
        /// <returns>Deserialized response object.</returns>
        public T Execute(IcsServiceRequest request)
        {
            // Recorded but not read anywhere in this class.
            ActiveRequest = request;

            // The timer is named after the request type, so every request of one type shares a
            // timer name.
            string name = string.Format("ics_service_request_{0}", request.GetType());
            TokenTimer tokenTimer = new TokenTimer(new TokenTimerDatabase(name), StartupTimingManager.Instance.GetNewInstanceId(), StartupTimingManager.Instance.GetCurrentSessionGuid());
            tokenTimer.TakeSnapshot(string.Format("Started {0}", name));

            // All exceptions become response objects, so Execute does not throw for failures
            // inside GenerateServiceResponse.
            T result = default(T);
            try
            {
                result = GenerateServiceResponse(request);
            }
            catch (Exception ex)
            {
                result = GenerateServiceExceptionResponse(ex);
            }

            // The timer is only disposed on the normal path.
            tokenTimer.TakeSnapshot(string.Format("Finished {0}", name));
            StartupTimingManager.Instance.PrintToStartupLog(tokenTimer, TimingMode.ServiceCalls);
            tokenTimer.Dispose();

            return result;
        }

        /// <summary>
        /// Decodes a Base64 reply that was fetched elsewhere; errors are logged and returned as a
        /// response instead of thrown.
        /// </summary>
        public T GenerateServiceResponse(string encodedStr)
        {
            try
            {
                return DeserializeServiceResponse(DecodeServiceResponse(encodedStr));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return GenerateServiceExceptionResponse(ex);
            }
        }
        #endregion
    }
}
