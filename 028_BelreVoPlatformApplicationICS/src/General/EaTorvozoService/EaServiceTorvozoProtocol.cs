/*
 * Runs one Ea service request through the third-pipe fetcher and turns the reply into an
 * EaServiceResponse<T>. Execute wraps the work in a timing token; GenerateEaServiceResponse
 * fetches through FetchServiceResponse, checks success, status and the ICS_ERROR header, and
 * either deserializes the body as JSON into T or builds a failure response with a message and a
 * visibility. Exceptions raised while producing the response reach the caller as
 * TorvozoServiceProtocolFailureException, either thrown directly or wrapping the original. The
 * factory is a MEF export that gives each protocol it creates the imported logging service.
 */
using System;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.EaTorvozoService
{
    public class EaServiceTorvozoProtocol<T> where T : new()
    {
        /// <summary>
        /// {0} receives the status code and {1} the request-key header value.
        /// </summary>
        private readonly string ERROR_MESSAGE = "TORVOZO Third Pipe Request Failed: EaServiceProtocolExecute Code: {0} Request-key: {1}";

        private EaServiceRequest ActiveRequest { get; set; }

        private ILoggingService LoggingService { get; }

        private string FormatErrorMessage(uint statusCode, string requestKey)
        {
            return string.Format(ERROR_MESSAGE, statusCode, requestKey);
        }

        private IResponse FetchServiceResponse(EaServiceRequest request)
        {
            IResponse response = null;
            try
            {
                // TimeAction times the first lambda; the second builds the timing record from the
                // endpoint and the response's chain id header.
                LoggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey)
                    .TimeAction(LoggingConstants.EaServiceProtocolExecute,
                        () =>
                        {
                            response =
                                BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FetcherWrapper.ThirdPipeWrapper.ExecuteEaServiceMethod(request
                                    );
                        },
                        () => new ThirdPipeCall(
                            request.RestfulEndPoint,
                            response.GetHeaderValue(LoggingConstants.ChainIdKey)));
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so the caller gets a null response instead
                // of an exception.
                Log.Error(ex);
            }

            return response;
        }

        private static T DeserializeServiceResponseImpl(string serializedResponse)
        {
            // A null or empty body gives default(T), which is null when T is a reference type,
            // even though T has a parameterless constructor.
            if (string.IsNullOrEmpty(serializedResponse))
            {
                return default(T);
            }

            try
            {
                // Only InvalidOperationException is converted here; any other exception from
                // deserialization goes up to Execute, which wraps it.
                return JsonConvert.DeserializeObject<T>(serializedResponse);
            }
            catch (InvalidOperationException ex)
            {
                throw new TorvozoServiceProtocolFailureException(
                    "Failed to deserialize Ea service response.",
                    ex);
            }
        }

        private static T DeserializeServiceResponse(string serializedResponse)
        {
            return DeserializeServiceResponseImpl(serializedResponse);
        }

        private EaServiceResponse<T> GenerateEaServiceResponse(EaServiceRequest request)
        {
            var response = FetchServiceResponse(request);
            // This default failure response is returned unchanged when the request fails but the
            // status is 200 or there is no ICS_ERROR header.
            var serviceResponse = new EaServiceResponse<T>
            {
                Status = EaServiceStatus.Failure,
                Message = "Empty Response",
                Visibility = MessageVisibility.Log
            };

            if (!response.RequestSucceeded())
            {
                var requestKey = response.GetHeaderValue("X-DataDirect-Request-Key");
                Log.Warn(FormatErrorMessage((uint)response.StatusCode, requestKey));

                var errorString = response.GetHeaderValue("ICS_ERROR") ?? string.Empty;

                // Example: status 500 with an ICS_ERROR header gives a failure whose message is
                // the response body; status 200 with the header keeps the default.
                if (response.StatusCode != 200 && errorString != string.Empty)
                {
                    MessageVisibility visibility = default(MessageVisibility);
                    // When the header text matches no MessageVisibility description, the failure
                    // is shown only in the log.
                    if (!Core.EnumExtensionMethods.TryGetEnumFromDescription(typeof(MessageVisibility), errorString, out visibility))
                    {
                        visibility = MessageVisibility.Log;
                    }

                    serviceResponse = new EaServiceResponse<T>
                    {
                        Status = EaServiceStatus.Failure,
                        Message = response.DataAsString,
                        Visibility = visibility
                    };
                }
            }
            else
            {
                // Deserialization runs before Status is set, so if it throws, the exception goes
                // to Execute and no Success response is returned.
                serviceResponse.ResponseData = DeserializeServiceResponse(response.DataAsString);
                serviceResponse.Status = EaServiceStatus.Success;
            }

            return serviceResponse;
        }

        public EaServiceTorvozoProtocol(ILoggingService loggingService)
        {
            Contract.Requires(loggingService != null);

            LoggingService = loggingService;
        }

        /// <summary>
        /// Builds its own DefaultLoggingService; the factory instead passes in the imported one.
        /// </summary>
        public EaServiceTorvozoProtocol() : this(new DefaultLoggingService())
        {
        }

        public EaServiceResponse<T> Execute(EaServiceRequest request)
        {
            ActiveRequest = request;
            // For endpoint "rates" the timer name is "ics_ea_request_rates".
            var timerName = $"ics_ea_request_{request.RestfulEndPoint}";

            // The token is disposed when the using block ends, after the finally block has taken
            // its last snapshot.
            using (var stopwatchToken = new TokenTimer(
                new TokenTimerDatabase(timerName),
                StartupTimingManager.StartupTimingManager.Instance.GetNewInstanceId(),
                StartupTimingManager.StartupTimingManager.Instance.GetCurrentSessionGuid()))
            {
                stopwatchToken.TakeSnapshot($"Started {timerName}");
                try
                {
                    return GenerateEaServiceResponse(request);
                }
                catch (TorvozoServiceProtocolFailureException)
                {
                    // Protocol failures from deserialization are rethrown as they are, so they are
                    // not wrapped a second time.
                    throw;
                }
                catch (Exception ex)
                {
                    throw new TorvozoServiceProtocolFailureException(
                        "Failed to execute the service response.", ex);
                }
                finally
                {
                    // The finally block runs on both success and failure, so each request gets a
                    // Finished snapshot and an entry in the startup log.
                    stopwatchToken.TakeSnapshot($"Finished {timerName}");

                    StartupTimingManager.StartupTimingManager.Instance.PrintToStartupLog(stopwatchToken,
                        StartupTimingManager.TimingMode.ServiceCalls);
                }
            }
        }
    }

    /// <summary>
    /// MEF exports this factory and, through the ImportingConstructor, supplies the ILoggingService
    /// it needs.
    /// </summary>
    [Export]
    public class EaServiceTorvozoProtocolFactory
    {
        private readonly ILoggingService _loggingService;

        [ImportingConstructor]
        public EaServiceTorvozoProtocolFactory(ILoggingService loggingService)
        {
            Contract.Requires(loggingService != null);
            _loggingService = loggingService;
        }

        /// <summary>
        /// Each call returns a new protocol instance; all of them share the factory's logging
        /// service.
        /// </summary>
        public EaServiceTorvozoProtocol<TResponse> CreateProtocol<TResponse>() where TResponse : new()
        {
            return new EaServiceTorvozoProtocol<TResponse>(_loggingService);
        }
    }
}
