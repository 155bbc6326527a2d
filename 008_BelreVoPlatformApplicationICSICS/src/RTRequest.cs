/*
 * Holds one real-time request: a ticker and the set of field names wanted for it. The constructor
 * requires both to be non-null and keeps the caller's set object itself rather than a copy, so
 * later changes to that set show through Fieldnames.
 */
#region

using System.Collections.Generic;
using AppContracts = System.Diagnostics.Contracts;

#endregion

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    ///     Represent a single request. Contains all information needed to create 1 request.
    /// </summary>
    public class RTRequest
    {
        #region Properties

        public string Ticker => _ticker;
        public ISet<string> Fieldnames => _fieldnames;

        #endregion

        #region Constructors

        public RTRequest(string ticker, ISet<string> fieldnames)
        {
            AppContracts.Contract.Requires(fieldnames != null);
            AppContracts.Contract.Requires(ticker != null);

            _ticker = string.Empty;
            _fieldnames = new HashSet<string>();
            _ticker = ticker;
            _fieldnames = fieldnames;
        }

        private readonly string _ticker;
        private readonly ISet<string> _fieldnames;

        #endregion
    }
}
