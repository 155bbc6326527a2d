/*
 * Immutable triple of parameter type, name and value, set once in the constructor and read through
 * the properties. ToString gives a one-line form; for name "symbol" and value "ABC" it yields
 * "Type: '<type>', [ 'symbol' => 'ABC' ]".
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.DataService;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper
{
    public class ThirdPipeRequestParameter
    {
        private readonly ParameterType_t _paramType;
        private readonly string _paramName;
        private readonly string _paramValue;

        public string ParameterName
        {
            get { return _paramName; }
        }

        public string ParameterValue
        {
            get { return _paramValue; }
        }

        public ParameterType_t ParameterType
        {
            get { return _paramType; }
        }

        /// <summary>
        /// No null checks are made, so a null name or value is stored as given.
        /// </summary>
        public ThirdPipeRequestParameter(ParameterType_t paramType, string paramName, string paramValue)
        {
            _paramType = paramType;
            _paramName = paramName;
            _paramValue = paramValue;
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            // A null name or value prints as empty quotes, because string.Format renders null
            // arguments as empty strings.
            return string.Format("Type: '{0}', [ '{1}' => '{2}' ]", ParameterType, ParameterName, ParameterValue);
        }
    }
}
