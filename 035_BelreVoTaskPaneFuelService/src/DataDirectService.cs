/*
 * Sends one named service request through the data-service executor and turns the JSON reply into
 * a ServiceResult. Invoke builds the request and places the input in a query parameter or in the
 * body, depending on size. It applies caching, timeout and long-running settings, with per-call
 * overrides taking precedence over constructor values. It then runs the request synchronously,
 * times it and reports the result to ServiceHistoryLogger. Any failure along the way is logged and
 * rethrown as ServiceException, so callers see a single exception type.
 */
using System;
using System.Diagnostics;
using System.Text;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.FuelService
{
    public class DataDirectService : ServiceBase
    {
        private readonly string _dataDirectServiceName;
        private readonly int _timeout = DefaultTimeout;
        private readonly int _longRunningDeadline = NonSetLongRunningDeadline;

        /// <summary>
        /// Read once per instance from the registry. True forbids cached responses; otherwise a
        /// cached response must be revalidated.
        /// </summary>
        private readonly bool _disableCaching = RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "FuelDisableCaching", false);

        /// <summary>
        /// Timeout and deadline are in seconds. Passing -1, the ServiceBase sentinel, for either
        /// one leaves it unset, so the executor's own default applies unless a per-call override is
        /// given.
        /// </summary>
        public DataDirectService(string serviceName, int timeout, int longRunningDeadline)
        {
            _dataDirectServiceName = serviceName;
            if (timeout != DefaultTimeout)
            {
                _timeout = timeout;
            }

            if (longRunningDeadline != NonSetLongRunningDeadline)
            {
                _longRunningDeadline = longRunningDeadline;
            }
        }

        public DataDirectService(string serviceName, int timeout) : this(serviceName, timeout, NonSetLongRunningDeadline)
        {
        }

        public override ServiceResult Invoke(string serviceName, string input, ServiceInvokeOverrides.Overrides serviceOverrides, Action<string> progressCallbackAction)
        {
            try
            {
                FuelServiceLogger.Info($"Invoking DataService: {serviceName} with input {ServiceManager.Summary(input)}");
                Stopwatch requestWatch = Stopwatch.StartNew();
                IExecutor executor = new ExecutorClass();
                // The request targets the name given to the constructor; the serviceName argument
                // travels only as the service_id parameter.
                IRequest dataRequest = executor.CreateRequest(_dataDirectServiceName, "");
                if (StandaloneUtilities.IsStandaloneOfficeUser())
                {
                    dataRequest.SetAllowResync(false);
                }
                dataRequest.SetParameter(ParameterType_t.ParameterType_EXPLICIT_OVERRIDE, ServiceIdArgument, serviceName);
                dataRequest.SetParameter(ParameterType_t.ParameterType_EXPLICIT_OVERRIDE, ReturnJsonObjectArgument, ReturnJsonObjectValue);

                const int maxQueryStringSize = 1750;
                // Input goes in the query string only when both its raw and escaped forms stay
                // under 1750 characters. For example, 1000 characters that escape to 1800 are sent
                // as UTF-8 body bytes instead.
                if (input.Length < maxQueryStringSize && (Uri.EscapeDataString(input).Length < maxQueryStringSize))
                    dataRequest.SetParameter(ParameterType_t.ParameterType_EXPLICIT_OVERRIDE, InputArgument, input);
                else
                {
                    var requestWithData = Encoding.UTF8.GetBytes(input);
                    dataRequest.Data = requestWithData;
                }

                if (_disableCaching)
                {
                    dataRequest.DisallowCachedResponse();
                }
                else
                {
                    dataRequest.RequireRevalidationForCachedResponse();
                }

                // An override other than -2 wins, but an override of exactly -1 means explicit
                // default, so no timeout is set even if the constructor gave one. For example,
                // override 30 gives 30000 ms, while override -2 with constructor value 120 gives
                // 120000 ms.
                if ((_timeout != DefaultTimeout) || (serviceOverrides.Timeout != ServiceInvokeOverrides.NonSetTimeout))
                {
                    if (serviceOverrides.Timeout != ServiceInvokeOverrides.NonSetTimeout)
                    {
                        if (serviceOverrides.Timeout != DefaultTimeout)
                        {
                            dataRequest.Timeout = (uint)(serviceOverrides.Timeout * 1000);   // Convert from seconds to milliseconds.
                        }
                    }
                    else
                    {
                        dataRequest.Timeout = (uint)(_timeout * 1000);   // Convert from seconds to milliseconds.
                    }
                }

                // Same precedence for the long-running deadline, where -1 marks unset at both
                // levels; the seconds value is converted to milliseconds.
                if ((_longRunningDeadline != NonSetLongRunningDeadline) || (serviceOverrides.LongRunningDeadline != ServiceInvokeOverrides.NonSetLongRunningDeadline))
                {
                    if (serviceOverrides.LongRunningDeadline != ServiceInvokeOverrides.NonSetLongRunningDeadline)
                    {
                        dataRequest.EnableLongRunningRequest((uint)(serviceOverrides.LongRunningDeadline * 1000), 10000, 60000);
                    }
                    else
                    {
                        dataRequest.EnableLongRunningRequest((uint)(_longRunningDeadline * 1000), 10000, 60000);
                    }
                }

                if (progressCallbackAction != null)
                {
                    dataRequest.SetProgressCallback(new ProgressCallback(progressCallbackAction));
                }

                var dataResponse = executor.Execute(dataRequest);
                // A failed status becomes an exception here, so the catch below wraps it like any
                // other error.
                if (!dataResponse.RequestSucceeded())
                {
                    throw new ApplicationException(dataResponse.StatusText.Trim());
                }

                ServiceResult serviceResult = ServiceResult.FromJson(dataResponse.DataAsString);
                // Elapsed time covers request execution and JSON parsing, since the watch stops
                // only after FromJson.
                requestWatch.Stop();

                serviceResult.TransferType = "DataDirect";
                serviceResult.TransferTime = requestWatch.Elapsed;

                ServiceHistoryLogger.ReportServiceRequest(new ServiceHistoryRecord(DateTime.Now,
                                                                                    serviceName,
                                                                                    input,
                                                                                    serviceResult));

                return serviceResult;
            }
            catch (Exception e)
            {
                FuelServiceLogger.Error("DataDirect error", e);

                // The original exception is kept as the inner exception.
                throw new ServiceException("Data Direct Error", e);
            }
        }

        /// <summary>
        /// Adapts a plain callback to the executor's progress interface, forwarding each update
        /// string unchanged.
        /// </summary>
        private class ProgressCallback : IProgressCallback
        {
            private Action<string> _progressCallbackAction;

            public ProgressCallback(Action<string> progressCallbackAction)
            {
                _progressCallbackAction = progressCallbackAction;
            }

            public void OnUpdateReceived(string progressUpdate)
            {
                if (_progressCallbackAction != null)
                {
                    _progressCallbackAction(progressUpdate);
                }
            }
        }
    }
}
