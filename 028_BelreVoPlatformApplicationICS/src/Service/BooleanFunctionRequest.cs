/*
 * Wraps a caller-supplied function name as a service request, with BooleanFunctionRegistry holding
 * one known name; a protocol sends that name as the FUNCTION argument.
 */
namespace BelreVo.Platform.Application.ICS.Service
{
    public class BooleanFunctionRegistry
    {
        public static readonly string DoesUserSupportSuperClient = "DoesUserSupportSuperClient";
    }

    public class BooleanFunctionRequest : IcsServiceRequest
    {
        #region Members

        private string _function;
        #endregion

        #region Overrides

        public override string Function
        {
            get { return _function; }
        }
        #endregion

        #region Constructors

        public BooleanFunctionRequest(string functionName)
        {
            _function = functionName;
        }
        #endregion

        #region Methods

        /// <summary>
        /// A null or empty name makes the Torvozo protocol cancel the request before any call,
        /// returning a Cancel-status response.
        /// </summary>
        public override bool IsExecutable()
        {
            return !string.IsNullOrEmpty(Function);
        }
        #endregion
    }
}
