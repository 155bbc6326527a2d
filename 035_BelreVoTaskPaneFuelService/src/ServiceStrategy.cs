/*
 * Defines how a service request is spread over a primary and an optional secondary ServiceBase.
 * Every strategy turns a final non-Ok status into a ServiceException, and Ok results are returned
 * unchanged. The failover strategy retries on the secondary when the primary fails. The comparison
 * paths re-run an already successful request against the secondary on a BackgroundWorker and only
 * log how the two results compare, without waiting for or affecting the returned result.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Globalization;

namespace BelreVo.TaskPane.FuelService
{
    public abstract class ServiceStrategyBase
    {
        protected ServiceBase Primary;
        protected ServiceBase Secondary;

        public ServiceStrategyBase(ServiceBase primary, ServiceBase secondary)
        {
            Primary = primary;
            Secondary = secondary;
        }

        public abstract ServiceResult Invoke(string service, string input, ServiceInvokeOverrides serviceInvokeOverrides, Action<string> progressCallbackAction);

        /// <summary>
        /// Any status other than Ok throws, including None and Unimplemented, with the result's
        /// status message as the exception text.
        /// </summary>
        protected static void ThrowOnFailure(ServiceResult result)
        {
            if (result.Status != ServiceResult.StatusType.Ok)
            {
                throw new ServiceException(result.StatusMessage);
            }
        }

        /// <summary>
        /// Starts the secondary replay on a BackgroundWorker and returns at once. Exceptions thrown
        /// while starting are logged, and those inside the replay are caught in DoCheck, so neither
        /// reaches the caller.
        /// </summary>
        protected void CheckResult(ServiceCheckArgument argument)
        {
            if (argument == null)
                return;

            try
            {
                var worker = new BackgroundWorker();
                worker.DoWork += DoCheck;
                worker.RunWorkerAsync(argument);
            }
            catch (Exception e)
            {
                FuelServiceLogger.Error("Error checking result for service " + argument.Service, e);
                return;
            }
        }

        protected class ServiceCheckArgument
        {
            public ServiceCheckArgument(string service, string input, ServiceResult result, ServiceInvokeOverrides serviceInvokeOverrides, Action<string> progressCallbackAction)
            {
                Service = service;
                Input = input;
                ServiceResult = result;
                ServiceInvokeOverrides = serviceInvokeOverrides;
                ProgressCallbackAction = progressCallbackAction;
            }

            public string LogId
            {
                get { return Service + ":" + Input; }
            }

            public string Service { get; set; }
            public string Input { get; set; }
            public ServiceResult ServiceResult { get; set; }
            public ServiceInvokeOverrides ServiceInvokeOverrides { get; set; }
            public System.Action<string> ProgressCallbackAction { get; set; }
        }

        /// <summary>
        /// Classifies the secondary outcome in order: Unimplemented, then Error, then a Result text
        /// mismatch, and otherwise Success. A secondary with status None but identical text also
        /// counts as Success. The event is always logged, but only Success records both transfer
        /// times keyed by TransferType. Only non-success writes a warning and both result texts to
        /// the debug log.
        /// </summary>
        private static void LogCheckFailure(string service, string input, ServiceResult first, ServiceResult second)
        {
            try
            {
                string statusMessage;
                Dictionary<string, string> eventDict = new Dictionary<string, string>();

                if (second.Status == ServiceResult.StatusType.Unimplemented)
                    statusMessage = "Unimplemented";
                else if (second.Status == ServiceResult.StatusType.Error)
                    statusMessage = "Failure";
                else if (first.Result != second.Result)
                    statusMessage = "Mismatch";
                else
                {
                    statusMessage = "Success";
                    // Times are formatted with three decimals in invariant culture, so 1.23456
                    // seconds is recorded as "1.235".
                    eventDict[first.TransferType + " Time Elapsed (seconds)"] = String.Format(CultureInfo.InvariantCulture, "{0:0.000}", first.TransferTime.TotalSeconds);
                    eventDict[second.TransferType + " Time Elapsed (seconds)"] = String.Format(CultureInfo.InvariantCulture, "{0:0.000}", second.TransferTime.TotalSeconds);
                }

                eventDict["Service"] = service;
                eventDict["Status"] = statusMessage;
                if (!String.IsNullOrEmpty(second.StatusMessage))
                {
                    eventDict["StatusMessage"] = second.StatusMessage;
                }

                FuelServiceLogger.LogSidebarEvent("ServiceComparison", eventDict);

                if (statusMessage == "Success")
                    return;

                string message = "Service comparison - " + service + " - " + statusMessage;

                if (!String.IsNullOrEmpty(second.StatusMessage))
                    message += "-" + second.StatusMessage;

                message += " - " + input;
                FuelServiceLogger.Warn(message);
                if (first.Result != null)
                    FuelServiceLogger.Debug("First result:\n" + first.Result);
                if (second.Result != null)
                    FuelServiceLogger.Debug("Second result:\n" + second.Result);
            }
            catch (Exception e)
            {
                FuelServiceLogger.Error(e);
            }
        }

        /// <summary>
        /// Runs on the worker thread and compares the primary result stored in the argument with a
        /// fresh secondary call for the same service and input.
        /// </summary>
        void DoCheck(object sender, DoWorkEventArgs e)
        {
            ServiceCheckArgument argument = e.Argument as ServiceCheckArgument;

            if (argument == null)
                return;

            try
            {
                ServiceResult result = Secondary.Invoke(argument.Service, argument.Input,
                    argument.ServiceInvokeOverrides.Override(ServiceInvokeOverrides.ServiceOrder.Secondary),
                    argument.ProgressCallbackAction);

                LogCheckFailure(argument.Service, argument.Input, argument.ServiceResult, result);
            }
            catch (Exception ex)
            {
                FuelServiceLogger.Error("Service comparison failure - " + argument.LogId + " - threw an exception.", ex);
            }
        }
    }

    /// <summary>
    /// Uses no secondary, so a non-Ok primary status surfaces directly as a ServiceException.
    /// </summary>
    public class PrimaryOnlyServiceStrategy : ServiceStrategyBase
    {
        public PrimaryOnlyServiceStrategy(ServiceBase primary)
            :
            base(primary, null)
        {
        }

        public override ServiceResult Invoke(string service, string input, ServiceInvokeOverrides serviceInvokeOverrides, Action<string> progressCallbackAction)
        {
            var result = Primary.Invoke(service, input,
                serviceInvokeOverrides.Override(ServiceInvokeOverrides.ServiceOrder.Primary),
                progressCallbackAction);

            ThrowOnFailure(result);

            return result;
        }
    }

    public class PrimaryFailoverSecondaryServiceStrategy : ServiceStrategyBase
    {
        private bool _logSecondaryOnSuccess;
        /// <summary>
        /// Per-instance switch: once the primary returns Error or throws, it is skipped for every
        /// later call on this strategy. Unimplemented and None results leave it enabled.
        /// </summary>
        private bool _primaryIsValid = true;
        public PrimaryFailoverSecondaryServiceStrategy(ServiceBase primary, ServiceBase secondary,
            bool logSecondaryOnSuccess)
            : base(primary, secondary)
        {
            _logSecondaryOnSuccess = logSecondaryOnSuccess;
        }

        public override ServiceResult Invoke(string service, string input, ServiceInvokeOverrides serviceInvokeOverrides, Action<string> progressCallbackAction)
        {
            // Preset to Error so that a skipped or throwing primary is treated as an error, which
            // both disables the primary and sends the call to the secondary.
            ServiceResult result = new ServiceResult() { Status = ServiceResult.StatusType.Error };

            if (_primaryIsValid)
            {
                try
                {
                    result = Primary.Invoke(service, input, 
                        serviceInvokeOverrides.Override(ServiceInvokeOverrides.ServiceOrder.Primary),
                        progressCallbackAction);
                }
                catch (Exception e)
                {
                    FuelServiceLogger.Error("Primary service failed - " + service, e);
                }
            }

            if (result.Status != ServiceResult.StatusType.Ok)
            {
                string message = "Primary service did not implement service call - " + service + ", going to backup service.  ";

                if (!String.IsNullOrEmpty(result.StatusMessage))
                    message += result.StatusMessage;

                FuelServiceLogger.Info(message);

                if (_primaryIsValid && result.Status == ServiceResult.StatusType.Error)
                {
                    _primaryIsValid = false;
                }

                // With no secondary, ThrowOnFailure always throws here, because the status is
                // known not to be Ok.
                if (Secondary == null)
                    ThrowOnFailure(result);

                result = Secondary.Invoke(service, input,
                    serviceInvokeOverrides.Override(ServiceInvokeOverrides.ServiceOrder.Secondary),
                    progressCallbackAction);

                ThrowOnFailure(result);
            }
            else if (_logSecondaryOnSuccess)
            {
                CheckResult(new ServiceCheckArgument(service, input, result, serviceInvokeOverrides, progressCallbackAction));
            }

            return result;
        }
    }

    /// <summary>
    /// The primary must succeed, otherwise a ServiceException is thrown. Every successful call is
    /// then replayed against the secondary in the background for comparison logging.
    /// </summary>
    public class PrimaryLogSecondaryServiceStrategy : ServiceStrategyBase
    {
        public PrimaryLogSecondaryServiceStrategy(ServiceBase primary, ServiceBase secondary)
            :
            base(primary, secondary)
        {
        }

        public override ServiceResult Invoke(string service, string input, ServiceInvokeOverrides serviceInvokeOverrides, Action<string> progressCallbackAction)
        {
            ServiceResult result = Primary.Invoke(service, input,
                serviceInvokeOverrides.Override(ServiceInvokeOverrides.ServiceOrder.Primary),
                progressCallbackAction);

            ThrowOnFailure(result);

            CheckResult(new ServiceCheckArgument(service, input, result, serviceInvokeOverrides, progressCallbackAction));

            return result;
        }
    }
}
