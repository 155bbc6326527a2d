/*
 * Common base for service transports: shared sentinels and request parameter names, plus an Invoke
 * that subclasses implement.
 */
namespace BelreVo.TaskPane.FuelService
{
    public abstract class ServiceBase
    {
        /// <summary>
        /// -1 marks a timeout or deadline left unset. ServiceInvokeOverrides uses -2 for an unset
        /// override timeout, where -1 instead means explicit default.
        /// </summary>
        protected static readonly int DefaultTimeout = -1;
        protected static readonly int NonSetLongRunningDeadline = -1;
        
        protected static readonly string ServiceIdArgument = "service_id";
        protected static readonly string ReturnJsonObjectArgument = "return_json_object";
        protected static readonly string InputArgument = "input";
        protected static readonly string ReturnJsonObjectValue = "1";

        public abstract ServiceResult Invoke(string serviceName, string input, ServiceInvokeOverrides.Overrides serviceOverrides, System.Action<string> progressCallbackAction);

        /// <summary>
        /// Calls the full overload with fresh, unset overrides and no progress callback.
        /// </summary>
        public ServiceResult Invoke(string serviceName, string input)
        {
            return Invoke(serviceName, input, new ServiceInvokeOverrides.Overrides(), null);
        }
    }
}
