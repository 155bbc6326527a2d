/*
 * Builds a RequestBenchmarks request that sends Benchmarks and Tickers as the BENCHMARKS and
 * TICKERS arguments.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class FetchBenchmarkRequest : IcsServiceRequest
    {
        #region Constants
        private const string FunctionName = "RequestBenchmarks";
        #endregion

        #region Properties

        public string Benchmarks
        {
            get;set;
        }

        public string Tickers
        {
            get; set;
        }
        #endregion


        #region Overrides
        /// <summary>
        /// Both keys are always present, with null values when the properties are unset; the
        /// dictionary is rebuilt on each read, so caller edits are lost.
        /// </summary>
        public override IDictionary<string, string> Arguments
        {
            get
            {
                IDictionary<string, string> args = new Dictionary<string, string>();

                args["BENCHMARKS"] = Benchmarks;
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
