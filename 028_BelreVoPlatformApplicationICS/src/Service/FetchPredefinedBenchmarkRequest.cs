/*
 * Builds a FetchPredefinedBenchmark request whose only argument is TICKERS, taken from the Tickers
 * property.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class FetchPredefinedBenchmarkRequest : IcsServiceRequest
    {
        #region Constants
        private const string FunctionName = "FetchPredefinedBenchmark";
        #endregion

        #region Properties

        public string Tickers
        {
            get;set;
        }
        #endregion


        #region Overrides
        /// <summary>
        /// The key is always added, even when Tickers is null; the Torvozo protocol copies it after
        /// the FUNCTION entry into the outgoing parameters.
        /// </summary>
        public override IDictionary<string, string> Arguments
        {
            get
            {
                IDictionary<string, string> args = new Dictionary<string, string>();

                args["TICKERS"] = Tickers;
                
                return args;
            }
        }

        public override string Function
        {
            get { return FunctionName; }
        }
        #endregion
    }
}
