/*
 * Event data naming the data that was added to a chart; the constructor requires a non-null name.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.ChartEventArgs {
    public class DataAddedEventArgs : ICS_ChartEventArgs {

        public string DataName { get; private set; }

        public DataAddedEventArgs(string dataName) {
            Contract.Requires(null != dataName);
            DataName = dataName;
        }
    }
}
