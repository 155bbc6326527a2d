/*
 * Holds the result sequence for one caller request. The group creates it empty, and the fetcher
 * later swaps in the data through SetResponse, so references handed out earlier see the new data.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    public class TimeSalesResponse
    {
        private IEnumerable<ResultData> _data;

        public IEnumerable<ResultData> ResponseData { get { return _data; } }

        public TimeSalesResponse(IEnumerable<ResultData> data)
        {
            Contract.Requires(data != null);

            this._data = data;
        }

        internal TimeSalesResponse()
        {
            this._data = Enumerable.Empty<ResultData>();
        }

        internal void SetResponse(IEnumerable<ResultData> data)
        {
            Contract.Requires(data != null);

            this._data = data;
        }
    }
}
