/*
 * Builds a RequestLocalMarketIndex request carrying LMIDB and TICKERS arguments; the database name
 * falls back to Price while no value is assigned.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class FetchLocalMarketIndexRequest : IcsServiceRequest
    {
        #region Constants
        private const string FunctionName = "RequestLocalMarketIndex";
        private const string DefaultDB = "Price";
        #endregion

        #region Properties

        /// <summary>
        /// Setting null restores the default: with _lmiDB null the getter returns Price, so LMIDB
        /// is never sent as null, while an empty string is sent as set.
        /// </summary>
        public string LocalMarketIndexDB
        {
            get { return _lmiDB ?? DefaultDB; }
            set { _lmiDB = value; }
        }

        public string Tickers
        {
            get;set;
        }

        public override IDictionary<string, string> Arguments
        {
            get
            {
                IDictionary<string, string> args = new Dictionary<string, string>();

                args["LMIDB"] = LocalMarketIndexDB;
                // Tickers is sent as given, null included.
                args["TICKERS"] = Tickers;

                return args;
            }
        }

        public override string Function
        {
            get { return FunctionName; }
        }
        #endregion

        #region Request Members

        private string _lmiDB;

        #endregion 
    }
}
